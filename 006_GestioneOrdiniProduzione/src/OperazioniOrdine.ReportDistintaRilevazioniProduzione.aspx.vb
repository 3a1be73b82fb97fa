' Adds report actions to the order-operations user control. The two Excel reports, the
' production-phase report and the production-detection report, both start a background job with an
' encrypted output path and packed request values. Each then emits a script that asks the page for
' the aggiornaavanzamento action, which follows that job. The order bill report is built at once
' as a PDF inside one ODBC transaction and opened in a new browser window. Before the detection
' report runs, a window lets the user pick a date range, a department and production lines, and
' its confirm button posts them back under the same parameter names the job launcher reads:
' datainizio, datafine, reparto and lineaproduzione.
Imports System.Data.Odbc
Imports System.IO
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports PWKernel
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniEtichette
Imports PWKernel.FunzioniProdotti

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    '************************************************
    '* GESTIONE PRODUZIONE PER FASE
    '************************************************
    Private Sub GeneraReportProduzioneFase()
        ' Any failure, including a failed job launch, is only logged; no script is added then, so
        ' the client never starts following a job.
        Try
            '' Check sul tipo report xls, controlla se esiste già un file se esiste cancella
            Dim Path As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PhysicalAziende, "GENERIC") & "ReportfaseProd_" & DateTime.Now.ToString("yyyyMMdd") & ".xlsx"
            If File.Exists(Path) Then
                File.Delete(Path)
            End If
            '' Crypto path
            Path = Utility.CryptData(Path)

            '' Lancio del job di generazione report
            Dim Argomenti As String = ""
            ' The job arguments are space separated: login id, session id, the command name
            ' ReportXlsProduzioneFase, then one encoded argument that packs all report values.
            Argomenti = Argomenti & Login.IDLogin
            Argomenti = Argomenti & " " & Login.SessionID
            Argomenti = Argomenti & " ReportXlsProduzioneFase "
            ' Six values are packed in a fixed order with ':' as separator and '\' as escape
            ' character, then turned into a single command-line argument; fasi, ordine and
            ' prodotto get & "" so a missing value becomes an empty string and keeps its position.
            Argomenti = Argomenti & " " & TelnoVan.EXEParamHelper.EXEParamHelper.EncodeParameterArgument(TelnoVan.EXEParamHelper.EXEParamHelper.EncodeParameters({Path, Request("datainizio"), Request("datafine"), Request("fasi") & "", Request("ordine") & "", Request("prodotto") & ""}, ":"c, "\"c))
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            ' The job is only launched (SoloLancio) and not awaited; the returned key is what the
            ' script below sends as chiavejob.
            Dim ChiaveJob As Integer = FunzioniPW.LanciaJob(0, "GenerazioneReport", FunzioniPegasoWeb.jobsType.SoloLancio, Login.Azienda, Login.Utente, DateTime.Now, Login.SessionID, Argomenti, , , , True)
            ' Only a negative key counts as a failed launch; zero passes and goes into the URL.
            If ChiaveJob < 0 Then Throw New Exception("er_LanciaJob_GenerazioneReport_ReportXlsProduzioneFase")

            Dim MyScript As New HtmlGenericControl("SCRIPT")
            ' The script URL reuses the current app and page, switches azione to
            ' aggiornaavanzamento with lanciato=true, and passes on the job key, the encrypted
            ' file path, format=xls and the action that started the report as operazioneorigine.
            Dim UrlAjax As String = "app=" & Request("app")
            UrlAjax &= "&page=" & Request("page")
            UrlAjax &= "&azione=aggiornaavanzamento"
            UrlAjax &= "&lanciato=true"
            UrlAjax &= "&chiavejob=" & ChiaveJob
            UrlAjax &= "&indirizzofile=" & Path
            UrlAjax &= "&format=xls"
            UrlAjax &= "&operazioneorigine=" & Request("azione")
            GeneraUrl(UrlAjax, False, False, False)
            ' The URL goes as it is into the single-quoted JavaScript literal, where its GeneraUrl
            ' fragments run.
            MyScript.InnerHtml &= "AjaxExecute('" & UrlAjax & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST',null,false);"
            ' The script element is rendered with this control, so the request to follow the job
            ' fires as soon as the response reaches the browser.
            Me.Controls.Add(MyScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    '************************************************
    '* REPORT DISTINTA
    '************************************************
    ''' <summary>
    ''' Recupera la distinta di inserimento produzione della riga di ordine di produzione ed apre in nuovo tab il reportistica pronta per la stampa 
    ''' </summary>
    Private Sub GeneraReportDistinta()
        '' Recupera Distinta Di Inserimento Produzione
        Dim MyPage As HtmlGenericControl
        ' Connection and transaction are opened here and handed to CreaReportDistinta, so its
        ' order, lot and label reads and its label insert share one transaction.
        Dim Dbdata As New OdbcConnection
        Dim DbdataTran As OdbcTransaction = Nothing
        Try
            Dbdata.ConnectionString = Login.DBAziendaString
            Dbdata.Open()
            DbdataTran = Dbdata.BeginTransaction

            ' Request("chiaveordine") is converted with CInt: a missing value becomes 0 and
            ' reaches the lookup, while non-numeric text throws and leads to the rollback below.
            Dim DistintaOrdineStampata As String = CreaReportDistinta(Dbdata, DbdataTran, CInt(Request("chiaveordine")))
            ' CreaReportDistinta returns an empty string on any failure, so no window is opened
            ' then; the transaction is still committed.
            If (DistintaOrdineStampata & "").Trim <> "" Then
                '' Apre in un'altra pagina il file appena generato
                MyPage = New HtmlGenericControl("SCRIPT")
                ' The returned path string goes as it is into the file parameter of
                ' fileviewer.aspx, with mime=pdf.
                MyPage.InnerHtml = "window.open('fileviewer.aspx?file=" & DistintaOrdineStampata & "&mime=pdf');"
                Me.Controls.Add(MyPage)
            End If

            ' The commit comes after the script is queued, and it keeps any label row inserted
            ' while the report was built.
            DbdataTran.Commit()
            Dbdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DbdataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back then.
            If DbdataTran IsNot Nothing Then DbdataTran.Rollback()

        Finally
            ' This runs on every path; the state check keeps it from closing a second time after
            ' the Close done on success.
            If Dbdata.State <> ConnectionState.Closed Then
                Dbdata.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Crea report distinta ordine e restituisce stringa crittografata path con nome del file da aprire
    ''' </summary>
    ''' <param name="Dbdata"></param>
    ''' <param name="DbdataTran"></param>
    ''' <param name="ChiaveOrdine"></param>
    ''' <returns></returns>
    Private Function CreaReportDistinta(ByRef Dbdata As OdbcConnection, ByRef DbdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As String
        ' Every exception in here, including those thrown for an empty path or a missing record,
        ' is logged and turned into an empty return, which the caller reads as "nothing to open".
        Try
            Dim PathFile As String = ""
            '' Standard o Pwreport
            Select Case Login.ParametriAziendali("MODALITASTAMPA")
                Case "SB"
                    ' The SB and LT branches differ only in the class used: both load the
                    ' Dictionary folder of this application, reject an empty path and encrypt the
                    ' result before returning it.
                    Dim MySB As New SB_ReportDistintaOrdine(Login, ListaParametri, ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"))
                    PathFile = MySB.StampaReportPDF(ChiaveOrdine)
                    If PathFile.Trim = "" Then Throw New Exception("er_GeneraReportPDF")
                    PathFile = Utility.CryptData(PathFile)
                Case "LT"
                    Dim MyLT As New LT_ReportDistintaOrdine(Login, ListaParametri, ListaFunzioni, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"))
                    PathFile = MyLT.StampaReportPDF(ChiaveOrdine)
                    If PathFile.Trim = "" Then Throw New Exception("er_GeneraReportPDF")
                    PathFile = Utility.CryptData(PathFile)
                ' PWREPORT and OLMOEC share one call with no extra data (Nothing), and the path
                ' they return is not passed through CryptData here.
                Case "PWREPORT", "OLMOEC"
                    Dim myPwreport As New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                    ' Template DistintaOrdPrz.rdlc and output name DistintaOrdineProduzione_<key>
                    ' are shared with Case Else; order key 125 gives DistintaOrdineProduzione_125.
                    PathFile = myPwreport.GeneraPDF(PWReport.PWReport.TipoStampa.DistintaOrdineProduzione, "DistintaOrdPrz.rdlc", Login.Lingua,
                                                    CInt(Login.NazioneAzienda), ChiaveOrdine, "DistintaOrdineProduzione_" & ChiaveOrdine,
                                                    True, Nothing)
                    If PathFile.Trim = "" Then Throw New Exception("er_Base_PWREPORT_GeneraReportPDFDistinta_" & ChiaveOrdine)
                Case Else
                    ' DatiReport carries extra values for the report; this branch adds only the
                    ' Barcode entry.
                    Dim DatiReport As New Hashtable
                    Dim LottoFittizio As TestataLotto = Nothing

                    '' recupera ordine
                    Dim MyRigaOrdineProduzione As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Dbdata, DbdataTran, ChiaveOrdine)
                    ' A key of zero or less means the order row was not found, and the whole
                    ' report is abandoned.
                    If MyRigaOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)

                    '' recupera parametri gestionali prodotto
                    Dim ParametriProdotto As ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Dbdata, DbdataTran, MyRigaOrdineProduzione.CodiceProdotto)
                    ' The lot search runs only when the product has a quality-control record that
                    ' asks for traceability or incoming control; otherwise it is skipped.
                    If ParametriProdotto.Chiave > 0 AndAlso (ParametriProdotto.Tracciabilita OrElse ParametriProdotto.controllaIngresso) Then
                        '' recupera lotto dell'ordine
                        Dim AL_TestataLotto As ArrayList = FunzioniControlloQualita.RecuperaTestateLottiDaOrigine(Dbdata, DbdataTran, TipoRiferimentoOrigineLotto.Ordine, 0, MyRigaOrdineProduzione.Chiave)
                        ' Nothing is treated as a failed query; an empty list only means no lot,
                        ' and the search goes on.
                        If AL_TestataLotto Is Nothing Then Throw New Exception("er_RecuperaTestateLottiDaOrigine_KOrd_" & MyRigaOrdineProduzione.Chiave)
                        ' Only the first lot returned is used.
                        If AL_TestataLotto.Count > 0 Then LottoFittizio = AL_TestataLotto.Item(0)

                        '' se non ho trovato il lotto dell'ordine, cerco il lotto dell'aggiornamento deposito
                        If LottoFittizio.Chiave = 0 Then
                            ' The product code is trimmed here but passed as it is in the
                            ' material-lot search below.
                            LottoFittizio = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(Dbdata, DbdataTran, (MyRigaOrdineProduzione.CodiceProdotto & "").Trim, TipoLotto.Interno, MyRigaOrdineProduzione.NumeroOrdine)
                            If LottoFittizio.Chiave <= 0 Then
                                LottoFittizio = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(Dbdata, DbdataTran, MyRigaOrdineProduzione.CodiceProdotto, TipoLotto.Materiale)

                                '' se non c'è un lotto di materiale, lo inserisce
                                If LottoFittizio.Chiave <= 0 Then
                                    ' The new material lot gets today as an eight-digit yyyyMMdd
                                    ' integer, the order quantity and no origin reference; unlike
                                    ' the other calls here, it is passed no connection or
                                    ' transaction.
                                    Dim ChiaveLotto As Integer = FunzioniControlloQualita.InserisciTestataLotto(TipoLotto.Materiale, "", "", MyRigaOrdineProduzione.CodiceProdotto, "", CInt(DateTime.Now.ToString("yyyyMMdd")), 0, MyRigaOrdineProduzione.Quantita, TipoRiferimentoOrigineLotto.NessunRiferimento)
                                    If ChiaveLotto <= 0 Then Throw New Exception("er_InserisciTestataLotto_fittizio_" & MyRigaOrdineProduzione.CodiceProdotto)
                                    ' The lot is read back by its new key to get the full header,
                                    ' whose LottoInterno goes into the barcode.
                                    LottoFittizio = FunzioniControlloQualita.RecuperaTestataLotto(Dbdata, DbdataTran, ChiaveLotto)
                                    If LottoFittizio.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_" & LottoFittizio.Chiave & "_" & MyRigaOrdineProduzione.CodiceProdotto & "_fittizio")
                                End If
                            End If
                        End If

                    End If

                    '' recupera etichetta 
                    Dim ChiaveEtichetta As Integer = 0
                    Dim ProgressivoEtichetta As Integer = 0
                    ' Labels are searched by lot key and product code; Nothing counts as a failed
                    ' query, while an empty list leads to the insert below.
                    Dim AL_Etichette As ArrayList = FunzioniEtichette.RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(Dbdata, DbdataTran, LottoFittizio.Chiave, MyRigaOrdineProduzione.CodiceProdotto)
                    If AL_Etichette Is Nothing Then Throw New Exception("er_RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif_" & LottoFittizio.Chiave & "_" & MyRigaOrdineProduzione.CodiceProdotto)

                    ' Only the first label found gives the key and the progressive; the loop exits
                    ' at once.
                    For Each ObjectEtichetta As Etichetta In AL_Etichette
                        ChiaveEtichetta = ObjectEtichetta.Chiave
                        ProgressivoEtichetta = ObjectEtichetta.Progressivo
                        Exit For
                    Next

                    '' Se non esiste metto un numero fittizzio di ultima etichetta a 0

                    '' INSERISCI ETICHETTA
                    If ChiaveEtichetta <= 0 Then
                        ChiaveEtichetta = FunzioniEtichette.InserisciEtichetta(Dbdata, DbdataTran, TipoEtichetta.IngressoProduzione, MyRigaOrdineProduzione.CodiceProdotto, LottoFittizio.Chiave, , MyRigaOrdineProduzione.Quantita)
                        If ChiaveEtichetta <= 0 Then Throw New Exception("er_inserisciEtichetta_" & MyRigaOrdineProduzione.CodiceProdotto & "_" & LottoFittizio.Chiave)
                    End If

                    '' Imposta parametri per chiamata report base
                    Dim StringaBarcode As String = "(240)" & MyRigaOrdineProduzione.CodiceProdotto
                    ' With no lot (key 0) a single space fills the lot value, so the (10) segment
                    ' is still present.
                    StringaBarcode = StringaBarcode & "(10)" & If(LottoFittizio.Chiave > 0, LottoFittizio.LottoInterno, " ")
                    ' The quantity becomes text in the current culture, then any comma becomes a
                    ' dot, so 12,5 is written 12.5 whatever the server locale.
                    StringaBarcode = StringaBarcode & "(30)" & (MyRigaOrdineProduzione.Quantita & "").Replace(",", ".")
                    StringaBarcode = StringaBarcode & "(96)" & MyRigaOrdineProduzione.NumeroOrdine
                    StringaBarcode = StringaBarcode & "(21)" & CStr(ProgressivoEtichetta + 1)
                    DatiReport.Add("Barcode", StringaBarcode)

                    ' Same call as the PWREPORT branch, but with DatiReport, so the template
                    ' receives the barcode built above.
                    Dim myPwreport As New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                    PathFile = myPwreport.GeneraPDF(PWReport.PWReport.TipoStampa.DistintaOrdineProduzione, "DistintaOrdPrz.rdlc", Login.Lingua,
                                                    CInt(Login.NazioneAzienda), ChiaveOrdine, "DistintaOrdineProduzione_" & ChiaveOrdine,
                                                    True, DatiReport)
                    If PathFile.Trim = "" Then Throw New Exception("er_Base_GeneraReportPDFDistinta_" & ChiaveOrdine)
            End Select

            Return PathFile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    '*******************************************************
    '* REPORT XLS RILEVAZIONI PRODUZIONE
    '*******************************************************
    ''' <summary>
    ''' Prepara finestra per scelta date da e a e settori produttivi, su tutte le rilevazioni effettuate (anche quelle effettuate non dal programma) 
    ''' </summary>
    Private Sub GeneraWindowReportXlsRilevazioniProduzione()
        Try
            '' Crea Window
            Dim MyWin As New WebWindow.WebWindow(Login, "windowreportxlsrilevazioniproduzione", True, Request("container2"))
            ' When no translation exists, the key itself is shown; every label in these windows
            ' follows the same rule.
            If Language.ContainsKey("reportxlsrilevazioniproduzione") Then
                MyWin.Title = Language("reportxlsrilevazioniproduzione")
            Else
                MyWin.Title = "reportxlsrilevazioniproduzione"
            End If
            '' Aggiunge la window al container
            MyWin.Width = 600
            MyWin.Height = 350

            '' Crea tabella
            GeneraWindowReportXlsRilevazioniProduzione_Tabella(MyWin)
            ' Closing the window turns off both key lists, the action list under the window name
            ' and the function list under the tool-prefixed name.
            MyWin.OnCloseWindow &= "DeActivateActionKeyList('windowreportxlsrilevazioniproduzione');DeActivateFunctionKeyList('toolwindowreportxlsrilevazioniproduzione');"
            Me.Controls.Add(MyWin)

            '' Creo un ActionKeyList
            Dim MyActionList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client id ClientID_ButtonConferma, which matches the
            ' ButtonConferma id given to the confirm button in the table method.
            MyActionList.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim MyK As New ControlliGrafici.KeyboardManager(Login, MyActionList, "windowreportxlsrilevazioniproduzione")
            Me.Controls.Add(MyK)

            '' Creo un FunctionKeyList
            Dim MyFuncList As New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction
            ' The function-key list is empty but is still registered, under the name the close and
            ' confirm handlers turn off.
            Dim MyK1 As New ControlliGrafici.KeyboardManager(Login, MyFuncList, "toolwindowreportxlsrilevazioniproduzione")
            Me.Controls.Add(MyK1)

            '' Creo i box per la popup search ricerca
            Dim Container41 As New HtmlGenericControl("DIV")
            ' The popup searches and date pickers are built with ClientID_Container4 and
            ' ClientID_Container5 as their targets, so these two divs must keep these ids.
            Container41.ID = "Container4"
            Me.Controls.Add(Container41)

            Dim Container51 As New HtmlGenericControl("DIV")
            Container51.ID = "Container5"
            Me.Controls.Add(Container51)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Prepara finestra per scelta date da e a e settori produttivi su cui fare il report
    ''' </summary>
    Private Sub GeneraWindowReportXlsRilevazioniProduzione_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            '' Crea tabella Messaggio
            GeneraWindowReportXlsRilevazioniProduzione_Tabella_Intestazione(Window)

            '' Tabella principale 
            Dim MyTable As New Table
            MyTable.CssClass = "PadTable"
            MyTable.Width = Unit.Percentage(100)
            Dim MyRow As New TableRow
            Dim MyCell As New TableCell
            MyCell.CssClass = "PadCell"

            '' tabella di scelta interna
            Dim TableIntestazione As New Table
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 1
            TableIntestazione.CellSpacing = 0
            Dim MyRowI As New TableRow
            '' Intestazione 1a colonna Data inizio
            Dim MyCellI As New TableCell
            MyCellI.Width = Unit.Percentage(20)
            MyCellI.CssClass = "BlueCell"
            '' traduzione intestazione prima colonna
            If Language.ContainsKey("datarilev") Then
                MyCellI.Text = Language("datarilev")
            Else
                MyCellI.Text = "datarilev"
            End If
            MyRowI.Cells.Add(MyCellI)
            '' Intestazione 2a colonna data on scheda descrittiva 
            MyCellI = New TableCell
            MyCellI.Width = Unit.Percentage(30)
            Dim MyLbl As New Label
            MyLbl.Text = " da "
            MyCellI.Controls.Add(MyLbl)
            ' The picker id SelDataInizio is also used by the confirm script, which reads its
            ' _Anno, _Mese and _Giorno fields by client id.
            Dim FieldSearch As New SelezionaData.SelezionaData(Login, "SelDataInizio", Me.ClientID & "_Container5")
            CType(FieldSearch, WebControl).Width = Unit.Percentage(80)
            FieldSearch.HighLight = True
            '' se c'è già la data la piazza, altrimenti mette 01/01 dell'anno precedente
            If Utility.IsDate(Request("datainizio") & "") Then
                FieldSearch.Parse(Request("datainizio"))
            Else
                FieldSearch.Parse(DateTime.Now.AddYears(-1).ToString("yyyy0101"))
            End If
            MyCellI.Controls.Add(FieldSearch)
            MyRowI.Cells.Add(MyCellI)

            '' Intestazione 3a colonna Data fine
            MyCellI = New TableCell
            MyCellI.Width = Unit.Percentage(20)
            MyCellI.CssClass = "BlueCell"
            '' traduzione intestazione terza colonna
            If Language.ContainsKey("datarilev") Then
                MyCellI.Text = Language("datarilev")
            Else
                MyCellI.Text = "datarilev"
            End If
            MyRowI.Cells.Add(MyCellI)
            '' Intestazione 4a colonna data fine
            MyCellI = New TableCell
            MyCellI.Width = Unit.Percentage(30)
            MyLbl = New Label
            MyLbl.Text = " a "
            MyCellI.Controls.Add(MyLbl)
            FieldSearch = New SelezionaData.SelezionaData(Login, "SelDataFine", Me.ClientID & "_Container5")
            CType(FieldSearch, WebControl).Width = Unit.Percentage(80)
            FieldSearch.HighLight = True
            If Utility.IsDate(Request("datafine") & "") Then
                FieldSearch.Parse(Request("datafine"))
            Else
                ' With no valid datafine in the request, the end date defaults to today.
                FieldSearch.Parse(DateTime.Now.ToString("yyyyMMdd"))
            End If
            MyCellI.Controls.Add(FieldSearch)
            MyRowI.Cells.Add(MyCellI)
            TableIntestazione.Rows.Add(MyRowI)


            '' Reparto
            MyRowI = New TableRow
            MyCellI = New TableCell
            MyCellI.Width = Unit.Percentage(20)
            MyCellI.CssClass = "BlueCell"
            '' traduzione intestazione prima colonna
            If Language.ContainsKey("reparto") Then
                MyCellI.Text = Language("reparto")
            Else
                MyCellI.Text = "reparto"
            End If
            MyRowI.Cells.Add(MyCellI)

            '' Cella contenente la popup che permette di selezionare il reparto
            MyCellI = New TableCell
            MyCellI.Width = Unit.Percentage(30)
            ' The department popup searches an_prz_reparti with single selection and is preset
            ' from the reparto parameter when it is not blank.
            Dim RicercaReparto As New PopUpRicerca.PopupRicerca(Login, "RicercaReparto", "an_prz_reparti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaReparto.Width = Unit.Percentage(80)
            If (Request("reparto") & "").Trim <> "" Then RicercaReparto.Value = Request("reparto")
            MyCellI.Controls.Add(RicercaReparto)
            MyRowI.Cells.Add(MyCellI)

            '' Intestazione colonna Linea produzione
            MyCellI = New TableCell
            MyCellI.Width = Unit.Percentage(20)
            MyCellI.CssClass = "BlueCell"
            '' traduzione intestazione terza colonna
            If Language.ContainsKey("lineaproduzione") Then
                MyCellI.Text = Language("lineaproduzione")
            Else
                MyCellI.Text = "lineaproduzione"
            End If
            MyRowI.Cells.Add(MyCellI)

            '' Cella contenente la popup che permette di selezionare le linee di produzione
            MyCellI = New TableCell
            ' The same variable is reused for the production-line popup, which searches
            ' an_prz_linee and allows multiple selection.
            RicercaReparto = New PopUpRicerca.PopupRicerca(Login, "RicercaLineaProduzione", "an_prz_linee", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
            RicercaReparto.Width = Unit.Percentage(80)
            RicercaReparto.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            ' A true LINEEAUTORIZREPORTALL shows every line of type P; Boolean.Parse throws on
            ' text that is not a boolean, which ends building this table and is only logged.
            If ListaFunzioni.ContainsKey("LINEEAUTORIZREPORTALL") AndAlso Boolean.Parse(ListaFunzioni("LINEEAUTORIZREPORTALL")) = True Then
                RicercaReparto.Filter &= "TIPOLINEA='P' "
            ElseIf ListaFunzioni.ContainsKey("LINEEAUTORIZREPORT") Or ListaFunzioni.ContainsKey("LINEEAUTORIZREPORT") Then
                ' The comma-separated list of allowed codes becomes an SQL IN list: A,B gives
                ' CODICE IN('A','B'), and an empty value gives CODICE IN('').
                Dim Condizione As String = ""
                If ListaFunzioni.ContainsKey("LINEEAUTORIZREPORT") Then
                    If ListaFunzioni("LINEEAUTORIZREPORT") <> "" Then Condizione &= ListaFunzioni("LINEEAUTORIZREPORT")
                End If

                RicercaReparto.Filter = "CODICE IN('" & Condizione.Replace(",", "','") & "')"
            Else
                RicercaReparto.Filter = "CODICE=''"
                ''   se non ci sono assegnate lineedi produzione non carico niente e visualizzo solo quelle di tipo produzione
                RicercaReparto.Filter &= " AND TIPOLINEA='P' "
            End If

            ' A previous line selection in the request is preset into the popup, as for the
            ' department.
            If (Request("lineaproduzione") & "").Trim <> "" Then RicercaReparto.Value = Request("lineaproduzione")
            MyCellI.Controls.Add(RicercaReparto)
            MyRowI.Cells.Add(MyCellI)
            TableIntestazione.Rows.Add(MyRowI)

            '' Bottone conferma
            MyRowI = New TableRow
            MyCellI = New TableCell
            MyCellI.ColumnSpan = 4
            MyCellI.HorizontalAlign = HorizontalAlign.Right
            Dim Button As New HtmlInputButton
            Button.ID = "ButtonConferma"
            ' The values taken from the request are JavaScript-encoded because the URL ends up
            ' inside a single-quoted onclick literal.
            Dim Url As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&confermato=true"
            ' The '+ ... +' parts close and reopen that literal, so the date is read from the
            ' picker fields when the button is clicked: year padded to 4, month and day to 2, so
            ' month 3 and day 9 give yyyy0309.
            Url &= "&datainizio='+ PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataInizio_Giorno').value, 2)+'"
            Url &= "&datafine='+ PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_SelDataFine_Giorno').value, 2)+'"
            ' The hidden fields of the popups hold the selected codes; they are URI-encoded
            ' because a multiple line selection can contain separators that would break the query
            ' string.
            Url &= "&reparto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaReparto_Hidden').value)+'"
            Url &= "&lineaproduzione='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLineaProduzione_Hidden').value)+'"
            GeneraUrl(Url, True, True, False)
            ' A click first turns off both key lists, then posts the URL with confermato=true into
            ' container2, naming the window as the fourth argument.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowreportxlsrilevazioniproduzione');DeActivateFunctionKeyList('toolwindowreportxlsrilevazioniproduzione');" & "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowreportxlsrilevazioniproduzione')")
            Button.Attributes.Add("class", "ButtonBlue")
            Button.Value = Language("conferma")
            MyCellI.Controls.Add(Button)
            MyRowI.Cells.Add(MyCellI)
            TableIntestazione.Rows.Add(MyRowI)

            MyCell.Controls.Add(TableIntestazione)
            MyRow.Cells.Add(MyCell)
            MyTable.Rows.Add(MyRow)
            Window.Controls.Add(MyTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Prepara intestazione finestra per scelta date da e a e settori produttivi su cui fare il report
    ''' </summary>
    Private Sub GeneraWindowReportXlsRilevazioniProduzione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            '' Tabella principale intestazione
            Dim MyTable As New Table
            MyTable.CssClass = "WhiteTable"
            MyTable.Width = Unit.Percentage(100)
            MyTable.CellPadding = 3
            MyTable.CellSpacing = 3
            Dim MyRow As New TableRow

            '' prima cella di sinistra con icona
            Dim MyCell As New TableCell
            MyCell.Width = Unit.Pixel(100)
            '' Crea div icona
            Dim MyDivIcon As New HtmlGenericControl("DIV")
            ' The icon class comes from Login.Icona and is added after the fixed IconDiv class.
            MyDivIcon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            MyCell.Controls.Add(MyDivIcon)
            MyRow.Cells.Add(MyCell)

            '' Seconda cella e messaggio di richiesta
            MyCell = New TableCell
            MyCell.CssClass = "BlueCell"
            ' The explanation text follows the same translation fallback as the title.
            If Language.ContainsKey("spiegazionereportxlsrilevazioniproduzione") Then
                MyCell.Text = Language("spiegazionereportxlsrilevazioniproduzione")
            Else
                MyCell.Text = "spiegazionereportxlsrilevazioniproduzione"
            End If
            MyRow.Cells.Add(MyCell)

            MyTable.Rows.Add(MyRow)
            Window.Controls.Add(MyTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Lancia la funzione ReportXlsRilevazioniProduzione nell'exe che va a generare il report excel (attraverso il servizio)
    ''' </summary>
    Private Sub ReportXlsRilevazioniProduzione()
        ' Works like the production-phase report, with a .xls file named RilevProd_ plus the date,
        ' and a job argument packing five values.
        Try
            '' Check sul tipo report xls, controlla se esiste già un file se esiste cancella
            Dim Path As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PhysicalAziende, "GENERIC") & "RilevProd_" & DateTime.Now.ToString("yyyyMMdd") & ".xls"
            If File.Exists(Path) Then
                File.Delete(Path)
            End If
            '' Crypto path
            Path = Utility.CryptData(Path)

            '' Lancio del job di generazione report
            Dim Argomenti As String = ""
            Argomenti = Argomenti & Login.IDLogin
            Argomenti = Argomenti & " " & Login.SessionID
            Argomenti = Argomenti & " ReportXlsRilevazioniProduzione "
            ' The packed values are, in order: path, start date, end date, department and
            ' production lines; the last two get & "" so a missing value stays an empty field.
            Argomenti = Argomenti & " " & TelnoVan.EXEParamHelper.EXEParamHelper.EncodeParameterArgument(TelnoVan.EXEParamHelper.EXEParamHelper.EncodeParameters({Path, Request("datainizio"), Request("datafine"), Request("reparto") & "", Request("lineaproduzione") & ""}, ":"c, "\"c))
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim ChiaveJob As Integer = FunzioniPW.LanciaJob(0, "GenerazioneReport", FunzioniPegasoWeb.jobsType.SoloLancio, Login.Azienda, Login.Utente, DateTime.Now, Login.SessionID, Argomenti, , , , True)
            ' As above, only a negative key is treated as a failed launch.
            If ChiaveJob < 0 Then Throw New Exception("er_LanciaJob")

            Dim MyScript As New HtmlGenericControl("SCRIPT")
            Dim UrlAjax As String = "app=" & Request("app")
            UrlAjax &= "&page=" & Request("page")
            UrlAjax &= "&azione=aggiornaavanzamento"
            UrlAjax &= "&lanciato=true"
            UrlAjax &= "&chiavejob=" & ChiaveJob
            UrlAjax &= "&indirizzofile=" & Path
            UrlAjax &= "&format=xls"
            UrlAjax &= "&operazioneorigine=" & Request("azione")
            GeneraUrl(UrlAjax, False, False, False)
            ' The job-following request runs as soon as the script renders, targeting the
            ' container2 element named in the request.
            MyScript.InnerHtml &= "AjaxExecute('" & UrlAjax & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST',null,false);"
            Me.Controls.Add(MyScript)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
End Class
