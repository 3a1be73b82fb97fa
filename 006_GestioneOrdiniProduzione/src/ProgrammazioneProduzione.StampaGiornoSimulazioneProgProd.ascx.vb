' Builds one day cell of a production calendar that shows simulated loads for the plant named in
' the request, and handles the actions that generate, move and confirm that simulation.
' StampaTabella_Mese_Giorno reads the day's loads and calendar entry, picks the cell's CSS class,
' and fills a list of draggable load items with tooltips and double-click actions.
' RiordinaCarichiProdGiorno sets the order of those items. The simulation actions call
' FunzioniOrdiniProduzione and then redraw through RicaricaCalendario, passing an error key when
' they fail. Confirmation runs as a background job: one handler launches it, the next shows its
' progress window, and the last checks its record before redrawing.
Imports PWKernel
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports OnBarcode.Barcode.WinForms
Imports System.Web.UI.HtmlControls
Imports PWReport
Imports System.Web.DataVisualization.Charting
Imports WebWindow
Imports Siberix.ReportWriter
Imports System.Drawing.Color
Imports ExcelMaker
Imports OfficeOpenXml
Imports FileUpload
Imports System.Globalization

Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl


#Region "Funzioni calendario"
    '**************************************************************************
    '   NOME FUNZIONE: StampaTabella_Mese_Giorno
    '**************************************************************************
    Private Sub StampaTabella_Mese_Giorno(ByRef DBData As OdbcConnection, ByRef CellPrincipale As TableCell, ByRef DataGiorno As DateTime, PrimoDelMese As DateTime, ListaFestivita As ArrayList, ByRef ListaIDGiorni As String, ListaChiaviOrdInCorso As ArrayList)
        Try

            ' Loads are read for the plant in the "impiantoprod" request value and for the day as
            ' a yyyyMMdd key; a missing value is passed on as an empty string.
            Dim ListaCaricoProduzGiorno As ArrayList = FunzioniOrdiniProduzione.RecuperaCaricoProduzioneSimulatoImpianto(DBData, Request("impiantoprod") & "", DataGiorno.ToString("yyyyMMdd"))

            'recupero i dati complessivi del giorno
            Dim oreproggiorno As Decimal = 0
            ' The day's total load in hours is summed before reordering, which does not change the
            ' sum. It drives the warning classes below.
            For Each CaricoProdGiorno As FunzioniOrdiniProduzione.CaricoProduzione In ListaCaricoProduzGiorno
                oreproggiorno = oreproggiorno + CaricoProdGiorno.TempoTotale
            Next

            'riordino i carichiprod per separarli
            ListaCaricoProduzGiorno = RiordinaCarichiProdGiorno(ListaCaricoProduzGiorno)

            'cerco se il giorno é festa o feria
            Dim tipogiorno As FunzioniCalendario.TipoGiornoCalendario = FunzioniCalendario.TipoGiornoCalendario.Normale
            ' A stored calendar entry for this day and plant (Chiave > 0) takes precedence over
            ' the festivity list, which is consulted only when no entry exists.
            Dim GiornoCalendario As FunzioniCalendario.GiornoCalendarioProduzione = FunzioniCalendario.RecuperaGiornoCalendarioProduzioneDaData(DBData, DataGiorno.ToString("yyyyMMdd"), Request("impiantoprod") & "")
            If GiornoCalendario.Chiave > 0 Then
                tipogiorno = GiornoCalendario.TipoGiorno
            Else
                For Each festivita As FunzioniCalendario.Festivita In ListaFestivita
                    ' Annual festivities match day and month in any year. Other festivities match
                    ' the exact yyyyMMdd date; only the Festivita and Ferie types change the day
                    ' type, and any other type lets the loop go on.
                    If festivita.Tipo = FunzioniCalendario.TipoFestivita.Annuale Then
                        If DataGiorno.Day = festivita.Giorno AndAlso DataGiorno.Month = festivita.Mese Then
                            tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Festivo
                            Exit For
                        End If
                    Else
                        If festivita.Data = DataGiorno.ToString("yyyyMMdd") Then
                            If festivita.Tipo = FunzioniCalendario.TipoFestivita.Festivita Then
                                tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Festivo
                                Exit For
                            ElseIf festivita.Tipo = FunzioniCalendario.TipoFestivita.Ferie Then
                                tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Ferie
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            CellPrincipale.VerticalAlign = VerticalAlign.Top

            ' Over-load warning, only in plant view and for today or later. It fires when hours
            ' are planned on a day whose stored type is not Normale, or when the load exceeds
            ' working hours by at least 0.3h (8h working, 8.5h loaded gives 0.5, so it warns). The
            ' stored TipoGiorno is tested here, not the festivity-derived tipogiorno. The yyyyMMdd
            ' strings compare in date order.
            If (Request("impiantoprod") & "").Trim <> "" AndAlso ((oreproggiorno > 0 AndAlso GiornoCalendario.TipoGiorno <> FunzioniCalendario.TipoGiornoCalendario.Normale) OrElse (oreproggiorno - GiornoCalendario.OreLavorative >= 0.3)) AndAlso DataGiorno.ToString("yyyyMMdd") >= DateTime.Now.ToString("yyyyMMdd") Then
                CellPrincipale.CssClass = "giornoavviso"
            ElseIf (Request("impiantoprod") & "").Trim <> "" AndAlso GiornoCalendario.Data > DateTime.Now.ToString("yyyyMMdd") AndAlso GiornoCalendario.TipoGiorno = FunzioniCalendario.TipoGiornoCalendario.Normale AndAlso GiornoCalendario.OreLavorative - oreproggiorno >= 0.3 Then
                CellPrincipale.CssClass = "giornoavviso2"
            ElseIf DataGiorno.ToString("yyyyMMdd") = Date.Now.ToString("yyyyMMdd") Then
                CellPrincipale.CssClass = "giornocorrente"
            ElseIf tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Festivo Then
                CellPrincipale.CssClass = "giornofesta"
            ElseIf tipogiorno = FunzioniCalendario.TipoGiornoCalendario.Ferie Then
                CellPrincipale.CssClass = "giornoferie"
            ElseIf DataGiorno.Month = PrimoDelMese.Month Then
                CellPrincipale.CssClass = "attivo"
            Else
                CellPrincipale.CssClass = "noattivo"
            End If

            'creo la tabella principale per tasto numero e container carichi

            Dim TabPrincipale As Table = New Table
            TabPrincipale.Width = Unit.Percentage(100)
            TabPrincipale.Height = Unit.Percentage(100)
            TabPrincipale.CellPadding = 0
            TabPrincipale.CellSpacing = 0

            'riga che contiene il tasto numero
            Dim Riga As TableRow = New TableRow
            Dim CellaNumero As TableCell = New TableCell
            CellaNumero.CssClass = "cellanumero"
            CellaNumero.HorizontalAlign = HorizontalAlign.Left
            CellaNumero.Height = Unit.Pixel(10)
            CellaNumero.Text = DataGiorno.Day
            ' The day number opens the day-settings action only in plant view. That action covers
            ' a single day, because datainizio and datafine are equal.
            If (Request("impiantoprod") & "").Trim <> "" Then 'se é vista impianto
                If Language.ContainsKey("impostagiornataproduzione") Then
                    CellaNumero.ToolTip = Language.Item("impostagiornataproduzione")
                Else
                    CellaNumero.ToolTip = "impostagiornataproduzione"
                End If
                Dim Url As String = "app=" & Request("app")
                Url = Url & "&page=" & Request("page")
                Url = Url & "&azione=" & "impostagiornataproduzione"
                Url = Url & "&datainizio=" & DataGiorno.ToString("yyyyMMdd")
                Url = Url & "&datafine=" & DataGiorno.ToString("yyyyMMdd")
                GeneraUrl(Url, True, True, True)
                ' The URL goes as it is into its single quotes in the handler, where its GeneraUrl
                ' fragment runs; the container is JavaScript-string-encoded.
                CellaNumero.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');")
            End If
            Riga.Cells.Add(CellaNumero)

            CellaNumero = New TableCell
            CellaNumero.CssClass = "cellaorelav"
            CellaNumero.HorizontalAlign = HorizontalAlign.Right
            ' The hours label and the "from … to" tooltip appear only when the calendar entry has
            ' working hours. A day with no entry shows an empty cell.
            If GiornoCalendario.OreLavorative > 0 Then
                CellaNumero.Text = GiornoCalendario.OreLavorative & "h "
                CellaNumero.ToolTip = GiornoCalendario.OreLavorative & "h from " & GiornoCalendario.OraInizio.ToString & " to " & GiornoCalendario.OraFine.ToString
            End If
            Riga.Cells.Add(CellaNumero)


            TabPrincipale.Rows.Add(Riga)

            'riga che contiene i carichi
            Riga = New TableRow

            'cella che contiene i carichi
            Dim CellaCarichiProd As TableCell = New TableCell
            CellaCarichiProd.ColumnSpan = 2
            Dim UlDrag As New HtmlControls.HtmlGenericControl("UL")
            UlDrag.Attributes.Add("class", "dragprogprod")
            ' The UL id is "Data" plus yyyyMMdd. SpostaCaricoProduzioneSimulato parses that date
            ' back from the posted id, with the control's ID and "_" prefixed. ListaIDGiorni
            ' collects the ids comma-separated for the caller.
            UlDrag.ID = "Data" & DataGiorno.ToString("yyyyMMdd")
            ListaIDGiorni = ListaIDGiorni & UlDrag.ID & ","

            ' Start times are chained: each load that is not DaProgrammare on a day other than
            ' today starts at OraInizioAttuale and ends TempoTotale hours later, and that end
            ' becomes the next start. From 06:00, a 2.5h load ends at 08:30 and the next load
            ' starts at 08:30.
            Dim OraInizioAttuale As TimeSpan = GiornoCalendario.OraInizio
            For Each CaricoProdGiorno As FunzioniOrdiniProduzione.CaricoProduzione In ListaCaricoProduzGiorno
                Dim Carico As FunzioniOrdiniProduzione.CaricoProduzione = CaricoProdGiorno
                Dim Ordine As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, Carico.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.COMPLETO)
                ' An order that cannot be read aborts the rest of this day; the catch logs it and
                ' the cell gets no table.
                If Not Ordine.Chiave > 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                Dim LiCarico As New HtmlGenericControl("LI")
                LiCarico.ID = "Carico" & Carico.Chiave
                ' With parameter CALENDARIOPERPRODOTTO true, items show the product code instead
                ' of the order number. Boolean.Parse throws on text other than True or False,
                ' which ends up in the catch.
                If ListaParametri.ContainsKey("CALENDARIOPERPRODOTTO") AndAlso ListaParametri.Item("CALENDARIOPERPRODOTTO") <> "" AndAlso Boolean.Parse(ListaParametri.Item("CALENDARIOPERPRODOTTO")) Then
                    LiCarico.InnerHtml = " " & Ordine.CodiceProdotto & " "
                Else
                    LiCarico.InnerHtml = " " & Ordine.NumeroOrdine & " "
                End If
                Dim StringaStile As String = ""
                ' The colour class follows the row type. DaProgrammare items also get
                ' "notdragprod".
                If Carico.TipoRiga = FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.DaProgrammare Then
                    StringaStile = StringaStile & "eventogrigio notdragprod "
                ElseIf Carico.TipoRiga = FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.ProgrammatoConOrdine Then
                    StringaStile = StringaStile & "eventoverde "
                ElseIf Carico.TipoRiga = FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.PrgrammatoSenzaOrdine Then
                    StringaStile = StringaStile & "eventoblu "
                End If

                ' An error marker goes on scheduled loads with zero time or more than 0.3h above
                ' the day's working hours (9h on an 8.5h day does not trigger, 9h on an 8h day
                ' does). The loading marker is checked only when that test fails. It applies to
                ' today's DaProgrammare loads whose order key is in ListaChiaviOrdInCorso.
                If Carico.TempoTotale = 0 OrElse Carico.TempoTotale - GiornoCalendario.OreLavorative > 0.3 Then
                    If Carico.TipoRiga <> FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.DaProgrammare Then
                        Dim btnDelete As New System.Web.UI.WebControls.Button
                        btnDelete.CssClass = "ButtonError"
                        LiCarico.Controls.Add(btnDelete)
                    End If
                ElseIf GiornoCalendario.Data = Date.Now.ToString("yyyyMMdd") AndAlso Carico.TipoRiga = FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.DaProgrammare Then
                    If ListaChiaviOrdInCorso.Contains(Ordine.Chiave) Then
                        Dim btnDelete As New System.Web.UI.WebControls.Button
                        btnDelete.CssClass = "ButtonLoading"
                        LiCarico.Controls.Add(btnDelete)
                    End If
                End If


                ' The segment class places the day inside the load's span: phase dates for
                ' ProgrammatoConOrdine, programme dates otherwise. Inside the span it is "corpo",
                ' on the last day "fine", on the first day "inizio", and "singolo" when the span
                ' is one day or the day falls outside it.
                If Carico.TipoRiga = FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.ProgrammatoConOrdine Then
                    If Carico.Data > Carico.DataInizioFase AndAlso Carico.Data < Carico.DataFineFase Then
                        StringaStile = StringaStile & "eventocorpo "
                    ElseIf Carico.Data > Carico.DataInizioFase AndAlso Carico.Data = Carico.DataFineFase Then
                        StringaStile = StringaStile & "eventofine "
                    ElseIf Carico.Data < Carico.DataFineFase AndAlso Carico.Data = Carico.DataInizioFase Then
                        StringaStile = StringaStile & "eventoinizio "
                    Else
                        StringaStile = StringaStile & "eventosingolo "
                    End If
                Else
                    If Carico.Data > Carico.DataInizioProgr AndAlso Carico.Data < Carico.DataFineProgr Then
                        StringaStile = StringaStile & "eventocorpo "
                    ElseIf Carico.Data > Carico.DataInizioProgr AndAlso Carico.Data = Carico.DataFineProgr Then
                        StringaStile = StringaStile & "eventofine "
                    ElseIf Carico.Data < Carico.DataFineProgr AndAlso Carico.Data = Carico.DataInizioProgr Then
                        StringaStile = StringaStile & "eventoinizio "
                    Else
                        StringaStile = StringaStile & "eventosingolo "
                    End If
                End If

                LiCarico.Attributes.Add("class", StringaStile)

                Dim TitLiCarico As String = "Ordine n° " & Ordine.NumeroOrdine & System.Environment.NewLine
                TitLiCarico = TitLiCarico & "prodotto: " & Carico.CodiceProdotto & " - " & Utility.GetCodeValue(DBData, "an_prod", Carico.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & System.Environment.NewLine
                ' TotalHours is truncated instead of using Hours, so loads over a day keep full
                ' hours: 26.5 gives "26h 30m" and 2.75 gives "2h 45m".
                TitLiCarico = TitLiCarico & "Carico di " & Math.Truncate(TimeSpan.FromHours(Carico.TempoTotale).TotalHours) & "h " & TimeSpan.FromHours(Carico.TempoTotale).Minutes & "m" & System.Environment.NewLine
                TitLiCarico = TitLiCarico & "per una qtà: " & Ordine.UnitaMisura & " " & Carico.Quantita.ToString("N0") & System.Environment.NewLine
                ' Loads dated today are assumed to start now. On other days DaProgrammare loads
                ' get no timing line, and DataInizio keeps this now-plus-load value, which still
                ' feeds OraInizioAttuale below.
                Dim DataInizio As Date = Date.Now.Add(TimeSpan.FromHours(Carico.TempoTotale))
                If Carico.Data = Date.Now.ToString("yyyyMMdd") AndAlso Carico.TipoRiga <> FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.DaProgrammare Then
                    DataInizio = Date.Now.Add(TimeSpan.FromHours(Carico.TempoTotale))
                    TitLiCarico = TitLiCarico & "iniziando adesso fine prod: " & DataInizio.ToString("dd/MM HH.mm")
                ElseIf Carico.Data = Date.Now.ToString("yyyyMMdd") AndAlso Carico.TipoRiga = FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.DaProgrammare Then
                    DataInizio = Date.Now.Add(TimeSpan.FromHours(Carico.TempoTotale))
                    TitLiCarico = TitLiCarico & "fine produzione prevista: " & DataInizio.ToString("dd/MM HH.mm")
                ElseIf Carico.TipoRiga <> FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.DaProgrammare Then
                    ' The start is rebuilt from the load's yyyyMMdd date plus the zero-padded HHmm
                    ' of OraInizioAttuale and "00" seconds. A blank DateTimeFormatInfo keeps the
                    ' parse independent of the server culture.
                    Dim dataora As Date = DateTime.ParseExact(Carico.Data & OraInizioAttuale.Hours.ToString.PadLeft(2, "0"c) & OraInizioAttuale.Minutes.ToString.PadLeft(2, "0"c) & "00", "yyyyMMddHHmmss", New System.Globalization.DateTimeFormatInfo)
                    DataInizio = dataora.Add(TimeSpan.FromHours(Carico.TempoTotale))
                    TitLiCarico = TitLiCarico & "iniziando alle " & dataora.ToString("dd/MM HH.mm") & " finirà alle " & DataInizio.ToString("dd/MM HH.mm")
                End If

                LiCarico.Attributes.Add("title", TitLiCarico)

                Dim Url As String = "app=" & Request("app")
                Url = Url & "&page=" & Request("page")
                Url = Url & "&azione=" & "modifcacaricoprodsim"
                Url = Url & "&chiavecarico=" & Carico.Chiave
                GeneraUrl(Url, True, True, True)
                LiCarico.Attributes.Add("ondblclick", "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');")
                UlDrag.Controls.Add(LiCarico)
                ' Only hour and minute carry over, so an end past midnight wraps onto the same
                ' date: 22:00 plus 3h makes the next load start at 01:00.
                OraInizioAttuale = New TimeSpan(DataInizio.Hour, DataInizio.Minute, 0)
            Next

            CellaCarichiProd.Controls.Add(UlDrag)

            Riga.Cells.Add(CellaCarichiProd)


            TabPrincipale.Rows.Add(Riga)

            CellPrincipale.Controls.Add(TabPrincipale)


        Catch ex As Exception
            ' Any failure leaves the cell without its table, though the CSS class set above
            ' remains.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' DataGiorno is ByRef: the caller's next cell takes the next day also when this one
            ' failed.
            DataGiorno = DataGiorno.AddDays(1)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a day's loads in three groups, keeping the original order within each group: loads
    ''' that started before this day, then loads that end on or before it, then the rest. Programme
    ''' dates are used when ChiaveProgramma &gt; 0, phase dates otherwise.
    ''' </summary>
    Private Function RiordinaCarichiProdGiorno(ByVal ListaCaricoProdOri As ArrayList) As ArrayList
        Try
            Dim ListaOrdinata As ArrayList
            'creo la lista ordinata: prima i carichi iniziati nei giorni precedenti, poi quelli che finiscono nel giorno, poi gli altri
            Dim ListaCaricoProdOrdinata As ArrayList = New ArrayList

            For Each CaricoProdGiorno As FunzioniOrdiniProduzione.CaricoProduzione In ListaCaricoProdOri
                Dim Carico As FunzioniOrdiniProduzione.CaricoProduzione = CaricoProdGiorno
                If Carico.ChiaveProgramma > 0 Then
                    If Carico.DataInizioProgr < Carico.Data Then ListaCaricoProdOrdinata.Add(Carico)
                Else
                    If Carico.DataInizioFase < Carico.Data Then ListaCaricoProdOrdinata.Add(Carico)
                End If
            Next

            ' The Contains checks keep a load in the first group that matches it. The final pass
            ' appends whatever neither date test selected, so every input load appears exactly
            ' once.
            For Each CaricoProdGiorno As FunzioniOrdiniProduzione.CaricoProduzione In ListaCaricoProdOri
                Dim Carico As FunzioniOrdiniProduzione.CaricoProduzione = CaricoProdGiorno
                If ListaCaricoProdOrdinata.Contains(Carico) = False Then
                    If Carico.ChiaveProgramma > 0 Then
                        If Carico.DataFineProgr <= Carico.Data Then ListaCaricoProdOrdinata.Add(Carico)
                    Else
                        If Carico.DataFineFase <= Carico.Data Then ListaCaricoProdOrdinata.Add(Carico)
                    End If
                End If
            Next
            For Each CaricoProdGiorno As FunzioniOrdiniProduzione.CaricoProduzione In ListaCaricoProdOri
                Dim Carico As FunzioniOrdiniProduzione.CaricoProduzione = CaricoProdGiorno
                If ListaCaricoProdOrdinata.Contains(Carico) = False Then
                    ListaCaricoProdOrdinata.Add(Carico)
                End If
            Next

            ListaOrdinata = ListaCaricoProdOrdinata

            Return ListaOrdinata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error it returns Nothing, which makes the caller's For Each fail and land in its
            ' catch.
            Return Nothing
        End Try
    End Function


#End Region

#Region "Genera simulazione PROG PROD"
    ''' <summary>
    ''' Asks for confirmation before generating. Yes re-posts the current azione with
    ''' confermato=true, and the Message text is appended to whatever the window already holds.
    ''' </summary>
    Private Sub GeneraWindowGeneraSimulazioneProgProd()
        Try
            Dim QuestionWindow As WebWindow.QuestionWindow = New WebWindow.QuestionWindow(Login, "windowgenerasimulazioneprogprod")
            QuestionWindow.Width = 300
            QuestionWindow.Height = 100
            If Language.ContainsKey("generasimulazioneprogprod") Then
                QuestionWindow.Title = Language.Item("generasimulazioneprogprod")
            Else
                QuestionWindow.Title = "generasimulazioneprogprod"
            End If
            If Language.ContainsKey("domandagenerasimulazioneprogprod") Then
                QuestionWindow.Message = QuestionWindow.Message & Language.Item("domandagenerasimulazioneprogprod")
            Else
                QuestionWindow.Message = QuestionWindow.Message & "domandagenerasimulazioneprogprod"
            End If
            Dim Url As String = "app=" & Request("app")
            Url = Url & "&page=" & Request("page")
            Url = Url & "&azione=" & Request("azione")
            GeneraUrl(Url, True, True, True)
            ' Yes re-posts the same azione with confermato=true; No and closing the window do
            ' nothing. The Url goes as it is, with the suffix appended.
            QuestionWindow.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            QuestionWindow.ActionOnNo = ""
            QuestionWindow.OnCloseWindow = ""
            Me.Controls.Add(QuestionWindow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraSimulazioneProgProd()
        Try
            ' Generation must succeed before the progress simulation is updated with argument 1.
            ' Either failure skips the rest and redraws the calendar with the error key.
            Dim Ris As Boolean = FunzioniOrdiniProduzione.GeneraSimulazioneProgProd()
            If Not Ris Then Throw New Exception("er_generasimulazioneprogprod")
            Dim Ris2 As Boolean = FunzioniOrdiniProduzione.AggiornaSimulazioneAvanzProduzione(1)
            If Not Ris2 Then Throw New Exception("er_AggiornaSimulazioneAvanzProduzione")
            RicaricaCalendario("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_generasimulazioneprogprod")
        End Try
    End Sub
#End Region


#Region "Sposta Carico Sim"
    Private Sub SpostaCaricoProduzioneSimulato()
        Try
            'recupero chiave giorno
            Dim IDGiorno As String = Request("idgiornoprog") & ""
            ' The posted ids are the rendered ones, with the control ID prefix stripped. "…_Data"
            ' followed by yyyyMMdd leaves the date, converted implicitly to an Integer; a leftover
            ' that is not numeric throws and is reported as er_spostacaricoprodsim.
            Dim ChiaveGiorno As Integer = IDGiorno.Replace(Me.ID & "_Data", "")
            Dim IDCarico As String = Request("idcarico") & ""
            ' The load key comes from the LI id, which is "Carico" plus Carico.Chiave.
            Dim ChiaveCarico As Integer = IDCarico.Replace(Me.ID & "_Carico", "")
            Dim Ris As Boolean = FunzioniOrdiniProduzione.SpostaCaricoProduzioneSimulato(ChiaveCarico, ChiaveGiorno)
            If Not Ris Then Throw New Exception("er_SpostaCaricoProduzioneSimulato")
            RicaricaCalendario("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_spostacaricoprodsim")
        End Try
    End Sub

#End Region


#Region "Conferma simulazione"

    ''' <summary>
    ''' Same confirmation pattern as generation. Yes re-posts the current azione with
    ''' confermato=true, and the job is launched from there.
    ''' </summary>
    Private Sub GeneraWindowConfermaSimulazioneProgProd()
        Try
            Dim QuestionWindow As WebWindow.QuestionWindow = New WebWindow.QuestionWindow(Login, "windowconfermasimulazioneprogprod")
            QuestionWindow.Width = 300
            QuestionWindow.Height = 100
            If Language.ContainsKey("confermasimulazioneprogprod") Then
                QuestionWindow.Title = Language.Item("confermasimulazioneprogprod")
            Else
                QuestionWindow.Title = "confermasimulazioneprogprod"
            End If
            If Language.ContainsKey("domandaconfermasimulazioneprogprod") Then
                QuestionWindow.Message = QuestionWindow.Message & Language.Item("domandaconfermasimulazioneprogprod")
            Else
                QuestionWindow.Message = QuestionWindow.Message & "domandaconfermasimulazioneprogprod"
            End If
            Dim Url As String = "app=" & Request("app")
            Url = Url & "&page=" & Request("page")
            Url = Url & "&azione=" & Request("azione")
            GeneraUrl(Url, True, True, True)
            QuestionWindow.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            QuestionWindow.ActionOnNo = ""
            QuestionWindow.OnCloseWindow = ""
            Me.Controls.Add(QuestionWindow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    Private Sub ConfermaSimulazProgProd_lancia()
        Try
            Dim FunzionijOB As FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
            ' Launches the confirmation as a data-update job for the company and session in Login.
            ' A negative id means the launch failed.
            Dim IDJobLanciato As Integer = FunzionijOB.LanciaJob(0, "ConfirmProgrProduz", PWKernel.FunzioniPegasoWeb.jobsType.AggiornamentoDati, Login.Azienda, "", DateTime.Now, Login.SessionID, "", "", "", "", True, 0, 0)
            If IDJobLanciato < 0 Then Throw New Exception("er_LanciaJob")

            ' The emitted script immediately posts azione confermasimulazioneprogprod_agg with the
            ' job key and the three container values, so the progress window opens in container2.
            Dim JScript As New HtmlControls.HtmlGenericControl("SCRIPT")
            JScript.InnerHtml = JScript.InnerHtml & "AjaxExecute('app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app") & "")
            JScript.InnerHtml = JScript.InnerHtml & "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page") & "")
            JScript.InnerHtml = JScript.InnerHtml & "&azione=confermasimulazioneprogprod_agg"
            JScript.InnerHtml = JScript.InnerHtml & "&lanciato=true"
            JScript.InnerHtml = JScript.InnerHtml & "&chiavejob=" & IDJobLanciato
            JScript.InnerHtml = JScript.InnerHtml & "&container1=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1") & "")
            JScript.InnerHtml = JScript.InnerHtml & "&container2=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            JScript.InnerHtml = JScript.InnerHtml & "&container3=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container3") & "")
            JScript.InnerHtml = JScript.InnerHtml & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST',null,false);"

            Me.Controls.Add(JScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_confermasimulazioneprogprod")
        End Try
    End Sub

    Private Sub ConfermaSimulazProgProd_agg()
        Try
            Dim ChiaveJob As Integer = 0

            ' A missing chiavejob leaves 0, which is passed on to the progress window. Non-numeric
            ' text makes Integer.Parse throw and the calendar redraw with the error key.
            If (Request("chiavejob") & "").Trim <> "" Then
                ChiaveJob = Integer.Parse(Request("chiavejob"))
            End If

            GeneraWindowAvanzJob(ChiaveJob)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_confermasimulazioneprogprod")
        End Try
    End Sub

    Private Sub ConfermaSimulazProgProd_complete()
        Try
            Dim ChiaveJob As Integer = 0

            If (Request("chiavejob") & "").Trim <> "" Then
                ChiaveJob = Integer.Parse(Request("chiavejob"))
            End If

            Dim FunzioniJob As PWKernel.FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)

            ' The job's monitor record must exist (Chiave > 0) before the calendar is redrawn
            ' without an error key.
            Dim Job As PWKernel.FunzioniPegasoWeb.JobMonitor = FunzioniJob.RecuperajobMonitor(ChiaveJob)
            If Not Job.Chiave > 0 Then Throw New Exception("ER_recuperaJob")

            RicaricaCalendario("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RicaricaCalendario("er_confermasimulazioneprogprod")
        End Try
    End Sub
#End Region

End Class
