' Handles the PresseStampiMescole parameter lines of a production order and the report panel of
' the order sheet, as part of the SchedaOrdine user control.
' ControllaDatiParametriPresseStampiMescole checks the posted fields and returns an error code.
' Only an empty code lets the caller run InserisciParametroPresseStampiMescole or
' ModificaParametroPresseStampiMescole, which parse the same request fields again and save them.
' StampaTabellaReport emits the toolbar first and then a table of PDF icons, and GeneraUrl
' completes each icon's AjaxExecute URL with the order key and the navigation state read from the
' request. The navigation and popup methods also emit script elements into the control's output,
' and every method logs its exceptions through Utility.LogRecord instead of rethrowing them.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Web.UI
Imports ControlliGrafici
Imports System.Web.UI.WebControls
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniControlloQualita
Imports TelnoVan

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region " Funzioni Private "
    ''' <summary>
    ''' Returns an error code for the posted parameter, or an empty string when the data may be
    ''' saved. "er_" codes mark a missing parameter or an unexpected exception, and "at_" codes mark
    ''' a missing value. Only the fields required by the specification's type are checked, and any
    ''' type not named in the Select passes with no check at all.
    ''' </summary>
    Private Function ControllaDatiParametriPresseStampiMescole() As String
        Dim DBData As New OdbcConnection
        Try
            ' The connection is opened only to read the specification. Every early Return below
            ' still passes through the Finally block, which closes it.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Controllo il codice della specifica
            If IsNothing(Request("parametro")) OrElse Request("parametro") = "" Then Return "er_parametrovuoto"

            ' Controllo i valori a seconda del tipo della specifica
            Dim Specifica As SpecificaTecnica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(DBData, Request("parametro"))
            ' Example: an interval specification with TipoConfronto.Intervallo and a blank
            ' valorenumerico2 returns "at_valorevuoto2". With any other comparison only the first
            ' bound is required, and a blank one returns "at_valorevuoto".
            Select Case Specifica.Tipo
                Case TipoSpecificaTecnica.NumeroIntero, TipoSpecificaTecnica.NumeroDecimale, TipoSpecificaTecnica.ValoreStringa, TipoSpecificaTecnica.ClassiDato
                    If Request("valoretestuale").IsEmpty() Then Return "at_valorevuoto"
                Case TipoSpecificaTecnica.NumeroIntervallo
                    If Specifica.TipoConfronto = FunzioniAnagrafiche.TipoConfronto.Intervallo Then
                        If Request("valorenumerico1").IsEmpty() Then Return "at_valorevuoto1"
                        If Request("valorenumerico2").IsEmpty() Then Return "at_valorevuoto2"
                    Else
                        If Request("valorenumerico1").IsEmpty() Then Return "at_valorevuoto"
                    End If
                    ' The tolerance is required for both comparison kinds of an interval
                    ' specification. It is checked after the bounds, so a request missing both
                    ' reports the bound first.
                    If Request("tolleranza").IsEmpty Then Return "at_tolleranzavuota"
            End Select

            ' Chiusura connessione
            DBData.Close()
            ' Types with no Case also reach this line, so an empty string means only that none of
            ' the listed checks failed.
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An exception here, for example from the specification lookup, is reported as a
            ' generic code rather than a missing value. The caller still skips the save because
            ' the code is not empty.
            Return "er_generico"
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves a new parameter for the combination in chiavecombinazione, built from the posted
    ''' fields. Callers run it only after ControllaDatiParametriPresseStampiMescole returned an
    ''' empty code. A failed save only reaches the log, since this method returns nothing to its
    ''' caller.
    ''' </summary>
    Private Sub InserisciParametroPresseStampiMescole()
        Try
            ' Rimpiazzo i valori numerici con separatore "," in punto
            Dim ci As NumberFormatInfo = New NumberFormatInfo()
            ci.CurrencyDecimalSeparator = ","

            ' With this provider, Decimal.Parse uses its NumberDecimalSeparator, which is "." for
            ' a new NumberFormatInfo. The comma-to-point replace is therefore what makes input
            ' such as "12,5" parse as 12.5. A missing field becomes "" through the concatenation
            ' and then fails to parse, so the method ends in the Catch without saving. For this
            ' reason the form sends 0 for the fields a type does not use.
            Dim valorenumerico1 As Decimal = Decimal.Parse((Request("valorenumerico1") & "").Replace(",", "."), ci)
            Dim valorenumerico2 As Decimal = Decimal.Parse((Request("valorenumerico2") & "").Replace(",", "."), ci)
            Dim valoretolleranza As Decimal = Decimal.Parse((Request("tolleranza") & "").Replace(",", "."), ci)

            ' Recupro la tipologia della tolleranza
            Const DEFAULTTOLLERANZA As TipoTolleranza = TipoTolleranza.Percentuale
            ' Percentuale applies when tipotolleranza is absent or blank, which is the case for
            ' every non-numeric type posted by the form.
            Dim ValoreTipotolleranza As TipoTolleranza = DEFAULTTOLLERANZA
            If (Request("tipotolleranza") & "").Trim() <> "" Then
                ' CType from String to an enum goes through the underlying integer, so the field
                ' must carry the numeric value, such as "1", as the tolerance drop-down's item
                ' values do. A name such as "Positiva" throws, and the save is skipped.
                ValoreTipotolleranza = CType((Request("tipotolleranza") & "").Trim(), TipoTolleranza)
            End If

            ' A False result becomes an exception, which the Catch below logs. A null
            ' valoretestuale is passed as an empty string.
            If FunzioniOrdiniProduzione.InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri(CInt(Request("chiavecombinazione")), Request("parametro"), If(Request("valoretestuale"), ""), valorenumerico1, valorenumerico2, ValoreTipotolleranza, valoretolleranza) = False Then Throw New Exception("er_InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same parsing and tolerance default as InserisciParametroPresseStampiMescole, but
    ''' updates the existing row identified by chiave instead of adding one to a combination.
    ''' </summary>
    Private Sub ModificaParametroPresseStampiMescole()
        Try
            ' Rimpiazzo i valori numerici con separatore "," in punto
            Dim ci As NumberFormatInfo = New NumberFormatInfo()
            ci.CurrencyDecimalSeparator = ","

            Dim valorenumerico1 As Decimal = Decimal.Parse((Request("valorenumerico1") & "").Replace(",", "."), ci)
            Dim valorenumerico2 As Decimal = Decimal.Parse((Request("valorenumerico2") & "").Replace(",", "."), ci)
            Dim valoretolleranza As Decimal = Decimal.Parse((Request("tolleranza") & "").Replace(",", "."), ci)

            ' Recupro la tipologia della tolleranza
            Const DEFAULTTOLLERANZA As TipoTolleranza = TipoTolleranza.Percentuale
            Dim ValoreTipotolleranza As TipoTolleranza = DEFAULTTOLLERANZA
            If (Request("tipotolleranza") & "").Trim() <> "" Then
                ValoreTipotolleranza = CType((Request("tipotolleranza") & "").Trim(), TipoTolleranza)
            End If

            ' The row is selected by chiave, not by chiavecombinazione. The edit form's confirm
            ' URL fills chiave from the stored parameter's key.
            If FunzioniOrdiniProduzione.ModificaCombinazionePresseStampiMescoleSuOrdine_Parametri(CInt(Request("chiave")), Request("parametro"), If(Request("valoretestuale"), ""), valorenumerico1, valorenumerico2, ValoreTipotolleranza, valoretolleranza) = False Then Throw New Exception("er_ModificaCombinazionePresseStampiMescoleSuOrdine_Parametri")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the report area: the toolbar first, then a table with one row for each module flag
    ''' enabled in ListaModuli, each row holding PDF icons that post to page 2 with their own
    ''' azione. If an exception occurs anywhere, including a non-boolean flag value or a phase code
    ''' missing from the registry, the toolbar stays on the page but no table is added. This is
    ''' because the table is added only at the end.
    ''' </summary>
    Private Sub StampaTabellaReport()
        Dim DBData As New OdbcConnection
        Try
            ' Connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            ' One connection serves every lookup below: the production phase, the lot, the stock,
            ' the quality check and the phase registry.
            DBData.Open()

            ' Creo la barra degli strumenti del report
            StampaTabellaReport_ToolBar()

            ' Creo la tabella del report
            Dim ReportTable As Table = New Table
            ReportTable.CssClass = "Desktop"

            Dim IconaLotto As Icon

            Dim StrTemp As String = ""

            ' If no module flag is enabled, no row is added and an empty table is still placed on
            ' the page.
            Dim TableRow As TableRow = New TableRow
            Dim TableCell As TableCell = New TableCell

            ' Aggiungo i report della scheda di produzione
            If ListaModuli.ContainsKey("GESTIONESTAMPEHTP") AndAlso Boolean.Parse(ListaModuli("GESTIONESTAMPEHTP")) Then
                ' Creo una nuova riga
                TableRow = New TableRow
                TableCell = New TableCell
                ' When Language has no translation, the key itself becomes the label. The toolbar
                ' uses the same fallback.
                If Not Language.ContainsKey("schedaproduzione") Then
                    StrTemp = "schedaproduzione"
                Else
                    StrTemp = Language("schedaproduzione")
                End If
                ' Every icon URL follows the same recipe. It starts with app, page=2 and the
                ' report's azione. GeneraUrl then runs with every flag set, so the report request
                ' carries the order key, the containers, the search filters, the tab and the
                ' confirmation state. The result is finally wrapped in an AjaxExecute call that
                ' posts to the container2 element.
                Dim UrlReport As String = "app=" & Request("app")
                UrlReport += "&page=2"
                UrlReport += "&azione=htpschedaproduzione"
                GeneraUrl(UrlReport, True, True, True, True)
                UrlReport = "AjaxExecute('" & UrlReport & "','" & Request("container2") & "','POST')"
                IconaLotto = New Icon(Login, StrTemp, UrlReport, "Pdf")
                TableCell.Controls.Add(IconaLotto)

                ' This label and the ones that follow are fixed text, not looked up in Language.
                StrTemp = "Scheda ciclo di produzione"
                UrlReport = "app=" & Request("app")
                UrlReport += "&page=2"
                UrlReport += "&azione=htpwindowcartellinostampaggio"
                GeneraUrl(UrlReport, True, True, True, True)
                UrlReport = "AjaxExecute('" & UrlReport & "','" & Request("container2") & "','POST')"
                IconaLotto = New Icon(Login, StrTemp, UrlReport, "Pdf")
                TableCell.Controls.Add(IconaLotto)

                ' The machine-parameter module is offered only when
                ' RecuperaFasediProduzioneStampaggioDaChiaveOrdine returns a record with a
                ' positive key. CInt throws on a non-numeric chiaveordine, and the exception drops
                ' the whole table.
                If FunzioniOrdiniProduzione.RecuperaFasediProduzioneStampaggioDaChiaveOrdine(DBData, CInt(Request("chiaveordine"))).Chiave > 0 Then

                    StrTemp = "Modulo parametri pressa"
                    UrlReport = "app=" & Request("app")
                    UrlReport += "&page=2"
                    UrlReport += "&azione=htpparametrimacchina"
                    GeneraUrl(UrlReport, True, True, True, True)
                    UrlReport = "AjaxExecute('" & UrlReport & "','" & Request("container2") & "','POST')"
                    IconaLotto = New Icon(Login, StrTemp, UrlReport, "Pdf")
                    TableCell.Controls.Add(IconaLotto)
                End If

                StrTemp = "Cartello produzione"
                UrlReport = "app=" & Request("app")
                UrlReport += "&page=2"
                UrlReport += "&azione=htpcartelloproduzione"
                GeneraUrl(UrlReport, True, True, True, True)
                UrlReport = "AjaxExecute('" & UrlReport & "','" & Request("container2") & "','POST')"
                IconaLotto = New Icon(Login, StrTemp, UrlReport, "Pdf")
                TableCell.Controls.Add(IconaLotto)

                Dim ChiaveGiacenzaGeneratoreCQ As Integer = 0

                ' Recupero la chiave della giacenza che ha generato il controllo qualita
                ' Ricavo i dati dal lotto, quindi dalla giacenza e infine dal controllo
                ' Devo comunque controllare se il lotto esiste prima di proseguire... inizio dal lotto
                Dim TestataLotto As TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DBData, Ordine.NumeroOrdine, Ordine.CodiceProdotto)
                ' The lot is found by the order number and product code of Ordine. Each later
                ' lookup runs only when the previous one returned a positive key, so any missing
                ' link quietly leaves out the three control modules without an error.
                If TestataLotto.Chiave > 0 Then

                    ' Continuo con la giacenza del lotto (metto lo stabilimento di produzione "ST" che è ST02)
                    ' la giacenza di generazione del lotto nei CQ è sempre da ST02 a ST01...
                    Dim Giacenza As GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, TestataLotto.Chiave, "ST")
                    If Giacenza.Chiave > 0 Then

                        ' Infine, se esiste la giacenza continuo caricando il controllo del lotto
                        Dim ControlloQualitaLotti As ControlloQualitaLotti = FunzioniControlloQualita.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBData, Giacenza.Chiave, TipoControllo.Iniziale)
                        ' Only the Iniziale control of this stock record is considered.
                        If ControlloQualitaLotti.Chiave > 0 Then
                            ' Se esiste il controllo, allora posso guardarmi la fase e verificare che sia una fase di stampaggio
                            ' Quindi vado avanti, se non è di stampaggio sono già alla fine e posso uscire stanti che
                            ' non ci sono moduli da stampare
                            If (ControlloQualitaLotti.FaseControllo & "").Trim <> "" Then
                                ' Verifico se questa fase è una fase di stampaggio e se il codice non è vuoto
                                Dim Fase As AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(DBData, (ControlloQualitaLotti.FaseControllo & "").Trim)
                                ' Unlike the other missing links, a phase code that is not in the
                                ' registry throws. The Catch then drops the whole report table,
                                ' not just these modules.
                                If (Fase.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & (ControlloQualitaLotti.FaseControllo & "").Trim)

                                ' Ora, solo se la fase è di stampaggio mi carico la chiave della registrazione del CQ
                                If Fase.isStampaggio Then
                                    ' Creo il modulo della registrazione del controllo del responsabile
                                    StrTemp = "Modulo di registrazine responsabile controllo"
                                    ' The three control modules differ only in azione. Each one
                                    ' also passes chiavecontrollo, so all three reports refer to
                                    ' the same control record.
                                    UrlReport = "app=" & Request("app")
                                    UrlReport += "&page=2"
                                    UrlReport += "&azione=htpmodulocontrolloresponsabile"
                                    UrlReport &= "&chiavecontrollo=" & ControlloQualitaLotti.Chiave
                                    GeneraUrl(UrlReport, True, True, True, True)
                                    UrlReport = "AjaxExecute('" & UrlReport & "','" & Request("container2") & "','POST')"
                                    IconaLotto = New Icon(Login, StrTemp, UrlReport, "Pdf")
                                    TableCell.Controls.Add(IconaLotto)

                                    ' Creo il modulo della registrazione del controllo degli operatori
                                    StrTemp = "Modulo di registrazione controllo operatore"
                                    UrlReport = "app=" & Request("app")
                                    UrlReport += "&page=2"
                                    UrlReport += "&azione=htpmodulocontrollooperatore"
                                    UrlReport &= "&chiavecontrollo=" & ControlloQualitaLotti.Chiave
                                    GeneraUrl(UrlReport, True, True, True, True)
                                    UrlReport = "AjaxExecute('" & UrlReport & "','" & Request("container2") & "','POST')"
                                    IconaLotto = New Icon(Login, StrTemp, UrlReport, "Pdf")
                                    TableCell.Controls.Add(IconaLotto)

                                    ' Creo il modulo della registrazione del controllo
                                    StrTemp = "Modulo di registrazione controllo"
                                    UrlReport = "app=" & Request("app")
                                    UrlReport += "&page=2"
                                    UrlReport += "&azione=htpmodulocontrollocontrollo"
                                    UrlReport &= "&chiavecontrollo=" & ControlloQualitaLotti.Chiave
                                    GeneraUrl(UrlReport, True, True, True, True)
                                    UrlReport = "AjaxExecute('" & UrlReport & "','" & Request("container2") & "','POST')"
                                    IconaLotto = New Icon(Login, StrTemp, UrlReport, "Pdf")
                                    TableCell.Controls.Add(IconaLotto)
                                End If
                            End If
                        End If
                    End If
                End If

                ' The single cell holding every icon built above becomes the only cell of this
                ' module's row.
                TableRow.Cells.Add(TableCell)
                ReportTable.Rows.Add(TableRow)
            End If

            ' This block is independent of the one above. With both flags true, the table gets two
            ' rows: the production reports first and the distintaprelievo row second.
            If ListaModuli.ContainsKey("GESTIONESTAMPELOMB") AndAlso Boolean.Parse(ListaModuli("GESTIONESTAMPELOMB")) Then
                ' Creo una nuova riga
                TableRow = New TableRow
                TableCell = New TableCell
                If Not Language.ContainsKey("distintaprelievo") Then
                    StrTemp = "distintaprelievo"
                Else
                    StrTemp = Language("distintaprelievo")
                End If
                Dim UrlReport As String = "app=" & Request("app")
                UrlReport += "&page=2"
                UrlReport += "&azione=distintaprelievopdf"
                GeneraUrl(UrlReport, True, True, True, True)
                UrlReport = "AjaxExecute('" & UrlReport & "','" & Request("container2") & "','POST')"
                IconaLotto = New Icon(Login, StrTemp, UrlReport, "Pdf")
                TableCell.Controls.Add(IconaLotto)
                TableRow.Cells.Add(TableCell)
                ReportTable.Rows.Add(TableRow)
            End If

            ' The table is added after the toolbar, so it renders below it.
            Me.Controls.Add(ReportTable)

            ' Chiusura connessione
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Adds a ToolBar with a single modify button. Its script posts azione=htpmodificadettreport to
    ''' the container2 element, carrying the same state that GeneraUrl appends to the report icons.
    ''' If an exception occurs, it is logged and no toolbar is added.
    ''' </summary>
    Private Sub StampaTabellaReport_ToolBar()
        Try
            ' Creo il tool delle voci
            Dim ToolBarItemCartellini As ToolBar = New ToolBar(Login, "ToolReportGALDANEX", False, ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim StrTemp As String = ""

            ' Per la modifica delle voci
            Dim UrlModifica As String = "app=" & Request("app")
            UrlModifica &= "&page=2"
            UrlModifica &= "&azione=htpmodificadettreport"
            GeneraUrl(UrlModifica, True, True, True, True)
            If Not Language.ContainsKey("htpmodificadettreport") Then
                StrTemp = "htpmodificadettreport"
            Else
                StrTemp = Language("htpmodificadettreport")
            End If
            ToolBarItemCartellini.AddButton("AjaxExecute('" & UrlModifica & "','" & Request("container2") & "','POST');", "ButtonModify", StrTemp, KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            ' Aggiungo il controllo alla pagina
            Me.Controls.Add(ToolBarItemCartellini)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the order's record lock and then sends the browser to page 1 of the app with
    ''' forzato=true. When SbloccaRecordOrdineProduzione returns False, the thrown exception is
    ''' logged and no redirect script is emitted, so the user stays on the sheet.
    ''' </summary>
    Private Sub TornaADesktop()
        Try
            ' Sblocco il record modificato
            If FunzioniOrdiniProduzione.SbloccaRecordOrdineProduzione(False, "SessionID") = False Then Throw New Exception("er_SbloccaRecordOrdineProduzione")

            ' Torno al desktop
            Dim GoTo_Url As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The redirect is a script element added to the control's output, so it takes effect
            ' only when the browser runs the rendered response.
            GoTo_Url.InnerHtml = "window.location.href = 'default.aspx?app=" & Request("app") & "&page=1&forzato=true'"
            Me.Controls.Add(GoTo_Url)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same unlock step as TornaADesktop, but returns to page 5 with the search details
    ''' kept.
    ''' </summary>
    Private Sub TornaASelezione()
        Try
            ' Sblocco il record modificato
            If FunzioniOrdiniProduzione.SbloccaRecordOrdineProduzione(False, "SessionID") = False Then Throw New Exception("er_SbloccaRecordOrdineProduzione")

            ' Vado alla selezione mantenendo i dettagli della ricerca
            Dim GoTo_Url As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim stringapassaggio As String = ""
            ' The flags are: no containers, search details yes, sheet details no, confirmation
            ' yes. The order key is always appended.
            GeneraUrl(stringapassaggio, False, True, False, True)
            ' The URL sits inside a single-quoted JavaScript string. GeneraUrl's '+
            ' encodeURIComponent(...)+' fragments for the search text need this to close and
            ' reopen the literal.
            GoTo_Url.InnerHtml = "window.location.href = 'default.aspx?app=" & Request("app") & "&page=5" & stringapassaggio & "'"
            Me.Controls.Add(GoTo_Url)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the information window by posting azione=informazioni to the container3 element.
    ''' Informazioni is appended to the query string as given.
    ''' </summary>
    Private Sub LanciaWindowInformazioni(ByVal Informazioni As String)
        Try
            Dim ScriptClient As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim UrlPostBack As String = "app=" & Request("app")
            UrlPostBack &= "&page=2"
            UrlPostBack &= "&azione=informazioni"
            UrlPostBack &= "&informazioni=" & Informazioni
            ScriptClient.InnerHtml = "AjaxExecute('" & UrlPostBack & "','" & Request("container3") & "','POST');"
            Me.Controls.Add(ScriptClient)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the record-locked window for UserInuse. A Nothing user becomes an empty string, is
    ''' encrypted with the session ID through Utility.SessionCryptData, and is then URL-encoded.
    ''' This way characters such as "+" or "&amp;" in the result cannot split the query string.
    ''' </summary>
    Private Sub LanciaWindowRecordBloccato(ByVal UserInuse As String)
        Try
            Dim ScriptClient As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim UrlPostBack As String = "app=" & Request("app")
            UrlPostBack &= "&page=2"
            UrlPostBack &= "&azione=informazionirecordlock"
            UrlPostBack &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, UserInuse & ""))
            ScriptClient.InnerHtml = "AjaxExecute('" & UrlPostBack & "','" & Request("container3") & "','POST');"
            Me.Controls.Add(ScriptClient)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Appends request state to Url in place (ByRef) and never clears it, so it must run once per
    ''' URL, after the fixed parameters. chiaveordine is always added. The flags add the three
    ''' container names, the search list state, the sheet tab and view modes, and confirmato.
    ''' Example: GeneraUrl(u, False, False, False, True) on "app=X" gives
    ''' "app=X&amp;chiaveordine=…&amp;confermato=…". A missing request value yields an empty
    ''' parameter such as "&amp;tab=".
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal IFContainer As Boolean, ByVal IFDettagliRicerca As Boolean, ByVal IFDettagliScheda As Boolean, ByVal IFConfermato As Boolean)
        Try
            Url &= "&chiaveordine=" & Request("chiaveordine")
            If IFContainer Then
                Url &= "&container1=" & Request("container1")
                Url &= "&container2=" & Request("container2")
                Url &= "&container3=" & Request("container3")
            End If

            If IFDettagliRicerca Then
                Url &= "&actualpage=" & Request("actualpage")
                Url &= "&totalpage=" & Request("totalpage")
                Url &= "&orddettaglio=" & Request("orddettaglio")
                Url &= "&ordverso=" & Request("ordverso")
                ' The free-text search fields are filtered through Utility.ValidateString and then
                ' wrapped in '+ encodeURIComponent('...')+'. This closes the caller's
                ' single-quoted JavaScript literal and lets the browser encode the value. It works
                ' only when Url ends up inside such a literal, as it does in every caller in this
                ' file.
                Url &= "&cercanumeroordine='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercanumeroordine"), ""), TelnoVan.TelnoVan.MatchType.ValidCharacters) & "')+'"
                ' The remaining search fields are appended exactly as posted.
                Url &= "&cercalineaproduzione=" & Request("cercalineaproduzione")
                Url &= "&cercaanno=" & Request("cercaanno")
                Url &= "&cercaprodotto='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercaprodotto"), ""), TelnoVan.TelnoVan.MatchType.ValidCharacters) & "')+'"
                Url &= "&cercastatoordine='+ encodeURIComponent('" & Utility.ValidateString(If(Request("cercastatoordine"), ""), TelnoVan.TelnoVan.MatchType.ValidCharacters) & "')+'"
                Url &= "&modalitaricerca=" & Request("modalitaricerca")
            End If

            If IFDettagliScheda Then
                Url &= "&tab=" & Request("tab")
                Url &= "&modalitavisualizza_dis=" & Request("modalitavisualizza_dis")
                Url &= "&modalitavisualizza=" & Request("modalitavisualizza")
            End If
            If IFConfermato Then Url &= "&confermato=" & Request("confermato")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Builds the technical specification table for one production phase: a header row, then one
    ''' row for each entry of ListaSpecifiche, in list order. The table ID embeds the phase key so
    ''' the hide script below can find it. If a specification code is missing from the registry or a
    ''' value fails to parse, the method logs the error and returns Nothing for the whole table.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Specifiche_Fase(ByRef DBData As OdbcConnection, ByVal ObjFase As FasediProduzione, ByVal ListaSpecifiche As List(Of SpecificaProduzione), ByRef ExternalTable As Table) As Table
        Try
            Dim RowTable As TableRow = Nothing
            Dim CellTable As TableCell = Nothing
            Dim Table As Table = New Table
            Table.ID = "TableSpec_" & ObjFase.Chiave
            Table.CellPadding = 3
            Table.CellSpacing = 0
            Table.Width = Unit.Percentage(100)

            RowTable = New TableRow
            RowTable.CssClass = "HeaderRow"
            Dim CellTableHeader As TableHeaderCell = New TableHeaderCell
            ' The column widths 15 + 35 + 23 + 25 + 2 add up to 100%.
            CellTableHeader.Width = Unit.Percentage(15)
            CellTableHeader.Text = Language.Translate("sequenza", "")
            CellTableHeader.ToolTip = Language.Translate("sequenza", "")
            RowTable.Cells.Add(CellTableHeader)

            RowTable.CssClass = "HeaderRow"
            CellTableHeader = New TableHeaderCell
            CellTableHeader.Width = Unit.Percentage(35)
            CellTableHeader.Text = Language.Translate("codicespecifica", "")
            CellTableHeader.ToolTip = Language.Translate("codicespecifica", "")
            RowTable.Cells.Add(CellTableHeader)

            CellTableHeader = New TableHeaderCell
            CellTableHeader.Width = Unit.Percentage(23)
            CellTableHeader.Text = Language.Translate("tspec", "")
            CellTableHeader.ToolTip = Language.Translate("tipospecifica", "")
            RowTable.Cells.Add(CellTableHeader)

            CellTableHeader = New TableHeaderCell
            CellTableHeader.Width = Unit.Percentage(25)
            CellTableHeader.Text = Language.Translate("valore", "")
            CellTableHeader.ToolTip = Language.Translate("valore", "")
            RowTable.Cells.Add(CellTableHeader)
            CellTableHeader = New TableHeaderCell
            CellTableHeader.Width = Unit.Percentage(2)
            CellTableHeader.Text = ""
            RowTable.Cells.Add(CellTableHeader)

            Table.Rows.Add(RowTable)

            ' Vado al ciclo delle specifiche associate alla fase
            Dim Specifica As SpecificaTecnica = Nothing
            For Each Specification As SpecificaProduzione In ListaSpecifiche
                ' Recupero la specifica e la aggiungo alla tabella se esiste
                Specifica = FunzioniAnagrafiche.RecuperaSpecificaTecnica(DBData, Specification.CodiceSpecifica)
                ' A blank Specifica.Codice means the lookup found nothing.
                If (Specifica.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaSpecificaTecnica_" & Specification.CodiceSpecifica)
                RowTable = New TableRow

                CellTable = New TableCell
                CellTable.CssClass = "CellaBordataInferiore"
                CellTable.HorizontalAlign = HorizontalAlign.Center
                CellTable.Text = Specification.Sequenza
                RowTable.Cells.Add(CellTable)

                CellTable = New TableCell
                CellTable.CssClass = "CellaBordataInferiore"
                CellTable.Attributes.Add("style", "padding-left: 10px !important;")
                CellTable.Text = Specifica.Codice & " - " & Specifica.Descrizione
                RowTable.Cells.Add(CellTable)

                CellTable = New TableCell
                CellTable.CssClass = "CellaBordataInferiore"
                CellTable.HorizontalAlign = HorizontalAlign.Center
                ' Only four types get a label. Any other type leaves this cell empty.
                Select Case Specifica.Tipo
                    Case TipoSpecificaTecnica.Tabellato
                        CellTable.Text = Language.Translate("tabellato", "")
                    Case TipoSpecificaTecnica.Ereditato
                        CellTable.Text = Language.Translate("ereditato", "")
                    Case TipoSpecificaTecnica.Calcolato
                        CellTable.Text = Language.Translate("calcolato", "")
                    Case TipoSpecificaTecnica.Forzato
                        CellTable.Text = Language.Translate("forzato", "")
                End Select
                RowTable.Cells.Add(CellTable)

                CellTable = New TableCell
                CellTable.CssClass = "CellaBordataInferiore"
                ' A blank stored value leaves the value cell empty, whatever the type.
                If (Specification.Valore & "").Trim() <> "" Then
                    ' A code followed by its description is shown for tabulated specs, for
                    ' inherited specs whose data type is tabulated, and for calculated specs that
                    ' name a database. Utility.GetCodeValue reads the description from
                    ' Specifica.Tabella, using the spec's table condition.
                    If Specifica.Tipo = TipoSpecificaTecnica.Tabellato OrElse (Specifica.Tipo = TipoSpecificaTecnica.Ereditato AndAlso Specifica.TipoDatoEreditato = TipoDatoEreditato.Tabellato) OrElse (Specifica.Tipo = TipoSpecificaTecnica.Calcolato AndAlso (Specifica.DataBase & "").Trim() <> "") Then
                        CellTable.Text = Specification.Valore & " - "
                        Dim ConnessionString As String = ""
                        ' A DataBase name other than the three listed leaves the connection string
                        ' empty.
                        Select Case Specifica.DataBase
                            Case "PWDB"
                                ConnessionString = Login.DBString
                            Case "PWDBFACTORY"
                                ConnessionString = Login.DBAziendaString
                            Case "PWGLOBAL"
                                ConnessionString = Login.DBGlobalString
                        End Select
                        CellTable.Text &= Utility.GetCodeValue(ConnessionString, Specifica.Tabella, Specification.Valore, Specifica.ColonnaCodice, Specifica.ColonnaDescrizione, True, New Specialized.StringCollection() From {Specifica.CondizioneTabella}, "")
                    Else
                        Select Case Specifica.TipoDatoEreditato
                            Case TipoDatoEreditato.Decimale
                                CellTable.HorizontalAlign = HorizontalAlign.Right
                                ' Points become commas, and the value is parsed with the current
                                ' culture and then printed with Specifica.Decimali places. Under a
                                ' culture that uses "," as its decimal separator, "12.5" with
                                ' Decimali = 2 becomes 12.5 and shows as "12,50".
                                CellTable.Text = Decimal.Parse(Specification.Valore.Replace(".", ",")).ToString("N" & Specifica.Decimali)
                            Case Else
                                CellTable.Text = Specification.Valore
                        End Select
                    End If
                End If
                RowTable.Cells.Add(CellTable)
                ' Receives the finished row before it is added to the table, so the row already
                ' holds its four cells.
                StampaTabella_Specifiche_Dati_CascadeMenu(RowTable, DBData, ObjFase, Specification)
                Table.Rows.Add(RowTable)
            Next

            ' Controllo se l'objects delle specifiche è "open" altrimenti lo chiudo
            If Not ("," & Request("specopen") & ",").Trim().Contains("," & ObjFase.Chiave & ",") Then
                ' Chiudo il div che contiene la tabella delle specifiche della fase
                Dim ScriptClient As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("SCRIPT")
                ' Reached only for phases not listed in specopen. Wrapping both sides in commas
                ' makes the match exact: with specopen "3,12", phase 12 matches ",12," while phase
                ' 1 finds no ",1,". Entries must be separated by commas with no spaces, and a
                ' missing specopen hides every phase's table.
                ScriptClient.InnerHtml = "$('" & Me.ClientID & "_" & Table.ID & "').hide();"
                Me.Controls.Add(ScriptClient)
            End If
            ' The hide script was added to this control, not to the returned table.
            Return Table
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        ' Reached only after an exception, which has already been logged.
        Return Nothing
    End Function
End Class
