' Opens a report file generated from the 'chiavedocumento' form value, either as a PDF in a viewer
' page or as a spreadsheet download. It also runs two bulk operations on the production orders
' listed in 'keyordini'. Bulk posting handles every order in one transaction: it commits all of
' them, or it rolls back and returns to the order search with an error key. Bulk closing gives
' each order its own transaction and collects failures as order key mapped to message key.
' VaiFinestraErroriOpMassive sends those failures as request parameters of an AJAX call.
' GeneraWindowErroriOpMassive and its three table builders read the same parameter names back to
' list each failed order with its product, state and translated reason. Every method catches its
' own exceptions and logs them with the current user.
#Region "Imports"

Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan

#End Region

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


#Region "Dichiarazioni"

    ' Dichiarazioni private

#End Region


    ''' <summary>
    ''' Lancia il report in pdf del documento carichi da terzista
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VelvoroStampaDocumentoCarichiTerzista()

        ' Any failure, including an empty result from GeneraStampa, is only logged; no script is
        ' added, so the browser opens nothing.
        Try

            ' GeneraStampa receives the raw 'chiavedocumento' form value and returns the name of
            ' the generated file; a blank result is treated as failure below.
            Dim ReportPDF As New VELVORO_DocumentoCarichiDaTerzista(Login, Language)
            Dim FileName As String = ""

            ' Ricerco il path del file che sarà salvato nella cartella della stampe
            FileName = ReportPDF.GeneraStampa(Request.Form("chiavedocumento"))

            ' Verifico la corretta creazione del file 
            If FileName.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            ' Scrivo il controllo sulla pagina che mi lancia l'anteprima del report
            Dim myScript As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")

            ' The script runs client side once the control renders and opens fileviewer.aspx in a
            ' new window, passing the file name and a pdf mime value.
            myScript.InnerHtml = "window.open('fileviewer.aspx?file=" & FileName & "&mime=pdf');"

            ' Aggiungo il controllo
            Me.Controls.Add(myScript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Lancia il report in xls del documento carichi da terzista
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VelvoroReportXlsDocumentoCarichiTerzista()

        Try

            ' Same flow as the PDF print, but the spreadsheet object returns an encrypted path
            ' that has to be decrypted before a URL can be built.
            Dim ReportXls As New VELVORO_ReportXlsCarichiDaTerzista(Login, Language)
            Dim pathFile As String = ""

            'Creazione dell'xls stampa vs. normale
            pathFile = ReportXls.GeneraStampa(Request.Form("chiavedocumento"))

            ' Verifico la corretta creazione del file 
            If pathFile.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            ' DecryptData gives back the physical file path; the URL below is derived from it by
            ' string replacement.
            Dim myFileFinal As String = Utility.DecryptData(pathFile)

            Dim myScript As System.Web.UI.HtmlControls.HtmlGenericControl =
               New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")

            ' Turns the physical path into a web path: the Root\PWNET prefix is removed,
            ' backslashes become slashes and AliasWeb is put in front. For example,
            ' Root\PWNET\stampe\r.xls becomes AliasWeb followed by /stampe/r.xls, opened in a
            ' window named Download.
            myScript.InnerHtml = "window.open('" & Login.AliasWeb &
                 myFileFinal.Replace(IO.Path.Combine(Login.RootPath, "PWNET"), "").Replace("\", "/").Replace("\", "/") & "','Download');"

            Me.Controls.Add(myScript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Creazione della finestra che mostra gli errori della stampa massiv
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VaiFinestraErroriOpMassive(hashOrdini As Dictionary(Of String, String))

        ' Builds the query for a second request with azione=erroriopmassive. 'kordini' lists the
        ' failed order keys joined by commas, and each key is also sent as its own parameter whose
        ' value is the error message key.
        Try
            Dim myScript As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")

            Dim linkScript As String = "app=" & Request.Item("app")
            linkScript &= "&page=" & Request.Item("page")
            linkScript &= "&azione=erroriopmassive"
            ' For errors {15: at_listeaperte, 22: er_saldaordiniproduzione} the link ends with
            ' kordini=15,22&15=at_listeaperte&22=er_saldaordiniproduzione.
            ' GeneraWindowErroriOpMassive_Tabella_Body reads it back under exactly those names.
            linkScript &= "&kordini=" & String.Join(",", hashOrdini.Keys)

            ' Passo gli errori
            For Each item As KeyValuePair(Of String, String) In hashOrdini
                linkScript &= "&" & item.Key & "=" & item.Value
            Next

            GeneraUrl(linkScript, True, True, False)

            ' The link goes as it is into the quoted literal, where its GeneraUrl fragments run;
            ' JavaScriptStringEncode keeps the container id inside its literal.
            myScript.InnerHtml = "AjaxExecute('" & linkScript & "','" &
                System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2") & "") & "','POST');"

            ' The AjaxExecute call is sent with the 'container2' id and POST. This is the same
            ' container that GeneraWindowErroriOpMassive passes to its WebWindow.
            Me.Controls.Add(myScript)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Creazione della finestra che mostra gli errori della stampa massiv
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowErroriOpMassive()

        ' The connection is used only by the body query. It is closed at the end of the Try, and
        ' again in Finally if an exception left it open.
        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Generazione della finestra
            Dim Window As New WebWindow.WebWindow(Login, "windowerrori", True, Request.Item("container2"))

            ' Setto le proprietà della finestra
            Window.Title = If(Language.ContainsKey("windowerrori"), Language.Item("windowerrori"), "windowerrori")
            ' The scroll table added below is 780 wide and 350 high, inside this 800x450 window
            ' and under the heading table.
            Window.Width = 800
            Window.Height = 450

            ' Genero l'header della tabella
            GeneraWindowErroriOpMassive_Tabella_Intestazione(Window)

            ' Genero la tabella
            Dim ScrollTableErrori = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollvariantivers", 350, True, 780, True, True)
            Window.Controls.Add(ScrollTableErrori)
            ' Header and body are separate tables with the same 20/30/10/50 percent column widths,
            ' so header cells line up with the rows. Either one is Nothing if its builder failed
            ' and logged.
            ScrollTableErrori.Header = GeneraWindowErroriOpMassive_Tabella_Header()
            ScrollTableErrori.Body = GeneraWindowErroriOpMassive_Tabella_Body(DBData)

            ' Associo la funzione di chiusura della finestra
            Window.OnCloseWindow = "DeActivateActionKeyList('windowerrori');" &
                "DeActivateFunctionKeyList('toolwindowerrori');"

            ' Aggiungo la window alla pagina
            Me.Controls.Add(Window)

            ' kEYBOARD
            Dim kM = New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction With
                        {.EnterKey = Me.ClientID & "_ButtonConferma"}
            ' In the 'windowerrori' action list, Enter is bound to this control's ButtonConferma
            ' element. The 'toolwindowerrori' list is created from a new default function list.
            Dim Tastiera = New ControlliGrafici.KeyboardManager(Login, kM, "windowerrori")
            Me.Controls.Add(Tastiera)
            Tastiera = New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowerrori")
            Me.Controls.Add(Tastiera)

            ' Generazione degli div necessari al funzionamento della finestra
            Dim myDiv As HtmlControls.HtmlGenericControl =
                New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            myDiv.ID = "Container4"
            Me.Controls.Add(myDiv)
            myDiv = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            myDiv.ID = "Container5"
            Me.Controls.Add(myDiv)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        Finally
            ' Reached after either path; it closes the connection only when the Try ended before
            ' its own Close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Adds a one-row heading table to the window: a 60px icon cell styled by the Login.Icona
    ''' class, and a 300px cell with the translated explanation. Window is passed ByRef, but only
    ''' its Controls collection is changed.
    ''' </summary>
    Private Sub GeneraWindowErroriOpMassive_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try
            ' Creazione della tabella principale
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            ' Creazione della riga con intestazione
            Dim Riga As New TableRow

            ' Cella con l'icona
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim IconDiv As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDivMedium " & Login.Icona)
            Cella.Controls.Add(IconDiv)
            Riga.Cells.Add(Cella)

            ' Cella con la spiegazione
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Pixel(300)
            ' Like every label in this file, the text comes from Language when the key exists and
            ' is otherwise the key itself.
            Cella.Text = If(Language.ContainsKey("spiegazioneerrori"), Language.Item("spiegazioneerrori"), "spiegazioneerrori")
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            ' Generazione
            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Builds only the header row of the error grid. If construction fails, it logs the error and
    ''' returns Nothing.
    ''' </summary>
    Private Function GeneraWindowErroriOpMassive_Tabella_Header() As Table

        Try

            ' Creo la tabella di dettaglio
            Dim TableReportErrori As New Table
            TableReportErrori.CssClass = "CoolGridSmall"
            TableReportErrori.Width = Unit.Percentage(100)
            TableReportErrori.CellPadding = 1
            TableReportErrori.CellSpacing = 0

            ' Riga di intestazione 
            Dim Row As New TableRow
            Row.CssClass = "HeaderRow"

            ' Colonna con numero ordine
            Dim Column As New TableHeaderCell

            ' The four widths (20, 30, 10 and 50 percent) add up to 100 and are repeated cell by
            ' cell in the body rows.
            Column.Width = Unit.Percentage(20)
            Column.CssClass = "textTruncate"
            Column.Text = If(Language.ContainsKey("nordine"), Language.Item("nordine"), "nordine")
            Column.ToolTip = If(Language.ContainsKey("numeroordine"), Language.Item("numeroordine"), "numeroordine")
            Row.Cells.Add(Column)

            ' Colonna prodotto
            Column = New TableHeaderCell
            Column.Width = Unit.Percentage(30)
            Column.CssClass = "textTruncate"
            Column.Text = If(Language.ContainsKey("prodotto"), Language.Item("prodotto"), "prodotto")
            Column.ToolTip = If(Language.ContainsKey("prodotto"), Language.Item("prodotto"), "prodotto")
            Row.Cells.Add(Column)

            ' Colonna fase di produzione
            Column = New TableHeaderCell
            Column.Width = Unit.Percentage(10)
            Column.CssClass = "textTruncate"
            ' The state column has no tooltip, unlike the other three header cells.
            Column.Text = If(Language.ContainsKey("statoordine"), Language.Item("statoordine"), "statoordine")
            Row.Cells.Add(Column)

            ' Colonna risultato
            Column = New TableHeaderCell
            Column.Width = Unit.Percentage(50)
            Column.CssClass = "textTruncate"
            Column.Text = If(Language.ContainsKey("risultato"), Language.Item("risultato"), "risultato")
            Column.ToolTip = If(Language.ContainsKey("listaerrorifile"), Language.Item("listaerrorifile"), "listaerrorifile")
            Row.Cells.Add(Column)

            ' Aggiungo la riga di intestazione
            TableReportErrori.Rows.Add(Row)

            Return TableReportErrori

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Builds one row per key in the 'kordini' request value, reading each order on DBData without
    ''' a transaction. A key that is not an integer, or an order whose lookup returns a key of zero
    ''' or less, aborts the whole table: the exception is logged and Nothing is returned, so no
    ''' partial list is shown.
    ''' </summary>
    Private Function GeneraWindowErroriOpMassive_Tabella_Body(ByRef DBData As OdbcConnection) As Table

        Try

            ' This text replaces any error key that Language does not know, and also a missing
            ' parameter.
            Dim MSG_GenericError As String = If(Language.ContainsKey("erroregenerico"), Language.Item("erroregenerico"), "erroregenerico")

            ' app and page are escaped with Uri.EscapeDataString so that they stay valid query
            ' values inside the order link.
            Dim linkScript As String = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
            linkScript &= "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
            linkScript &= "&tab=dettagli"

            ' The initial instance is replaced on every iteration by the retrieved order.
            Dim ordineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

            ' Creo la tabella di dettaglio
            Dim TableReportErrori As New Table
            TableReportErrori.CssClass = "CoolGridSmall"
            TableReportErrori.Width = Unit.Percentage(100)
            TableReportErrori.CellPadding = 1
            TableReportErrori.CellSpacing = 0

            ' For Each converts each comma-separated piece to Integer. A missing 'kordini', or an
            ' empty one (Split returns one empty piece), fails here and ends in the Catch.
            For Each codiceOrdine As Integer In Request.Item("kordini").Split(",")

                ' Recupero dell'ordine 
                ordineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, codiceOrdine, False)

                ' Verifica della riuscita dell'aggiornamento
                If ordineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & codiceOrdine)

                ' Creo la riga
                Dim Riga As New TableRow

                ' Colonna con numero ordine
                Dim Colonna As New TableCell()
                Colonna.Width = Unit.Percentage(20)
                Colonna.HorizontalAlign = HorizontalAlign.Center
                Colonna.CssClass = "textTruncate LinkCell"
                ' Double-clicking the order number runs the tab-switch script for default.aspx
                ' with tab=dettagli and modalitascheda=visualizza. The order key is first reduced
                ' to digits by ValidateString and then URI-encoded client side.
                Colonna.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" &
                                          linkScript & "&chiaveordine='+ encodeURIComponent('" &
                                          Utility.ValidateString(ordineProduzione.Chiave, MatchType.Numerici) &
                                          "') + '&modalitascheda=visualizza", ""))
                Colonna.Text = ordineProduzione.NumeroOrdine
                Colonna.ToolTip = ordineProduzione.NumeroOrdine

                Riga.Cells.Add(Colonna)

                ' Colonna prodotto
                Colonna = New TableCell()
                Colonna.Width = Unit.Percentage(30)
                Colonna.CssClass = "textTruncate"
                Colonna.HorizontalAlign = HorizontalAlign.Center
                Colonna.Text = ordineProduzione.CodiceProdotto & " - " & ordineProduzione.DescProd

                Colonna.ToolTip = ordineProduzione.CodiceProdotto & " - " & ordineProduzione.DescProd

                Riga.Cells.Add(Colonna)

                ' Colonna fase di produzione
                Colonna = New TableCell()
                Colonna.Width = Unit.Percentage(10)
                Colonna.HorizontalAlign = HorizontalAlign.Center

                Dim StatoOP As HtmlControls.HtmlInputButton = Nothing

                ' Maps the order state to the content of the cell. CONFERMATO sets only a tooltip
                ' on the cell. SALDATO shows a tick titled with the 'confermato' label. Any state
                ' not listed falls to Case Else and shows a close icon titled 'annullato'.
                Select Case ordineProduzione.StatoOrdine
                    Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.CONFERMATO
                        Colonna.ToolTip = If(Language.ContainsKey("confermato"), Language.Item("confermato"), "confermato")
                    Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.RILASCIATO
                        ' An empty Value leaves the button without text, so its look comes from
                        ' the CSS class alone.
                        StatoOP = New HtmlControls.HtmlInputButton With {.Value = ""}
                        StatoOP.Attributes.Add("class", "ButtonLoadingGreen")
                        StatoOP.Attributes.Add("title", If(Language.ContainsKey("rilasciato"), Language.Item("rilasciato"), "rilasciato"))
                        Colonna.Controls.Add(StatoOP)
                    Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.INCORSO
                        StatoOP = New HtmlControls.HtmlInputButton With {.Value = ""}
                        StatoOP.Attributes.Add("class", "ButtonLoading")
                        StatoOP.Attributes.Add("title", If(Language.ContainsKey("incorso"), Language.Item("incorso"), "incorso"))
                        Colonna.Controls.Add(StatoOP)
                    Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.INPAUSA
                        StatoOP = New HtmlControls.HtmlInputButton With {.Value = ""}
                        StatoOP.Attributes.Add("class", "ButtonPause")
                        StatoOP.Attributes.Add("title", If(Language.ContainsKey("inpausa"), Language.Item("inpausa"), "inpausa"))
                        Colonna.Controls.Add(StatoOP)
                    Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.INPRODUZIONE
                        StatoOP = New HtmlControls.HtmlInputButton With {.Value = ""}
                        StatoOP.Attributes.Add("class", "ButtonLoadingRed")
                        StatoOP.Attributes.Add("title", If(Language.ContainsKey("inproduzione"), Language.Item("inproduzione"), "inproduzione"))
                        Colonna.Controls.Add(StatoOP)
                    Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.INFASEPRODPRINCIPALE
                        StatoOP = New HtmlControls.HtmlInputButton With {.Value = ""}
                        StatoOP.Attributes.Add("class", "ButtonLoadingBlue")
                        StatoOP.Attributes.Add("title", If(Language.ContainsKey("infaseprodprincipale"), Language.Item("infaseprodprincipale"), "infaseprodprincipale"))
                        Colonna.Controls.Add(StatoOP)
                    Case PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.SALDATO
                        StatoOP = New HtmlControls.HtmlInputButton With {.Value = ""}
                        StatoOP.Attributes.Add("class", "ButtonTick")
                        StatoOP.Attributes.Add("title", If(Language.ContainsKey("confermato"), Language.Item("confermato"), "confermato"))
                        Colonna.Controls.Add(StatoOP)
                    Case Else
                        StatoOP = New HtmlControls.HtmlInputButton With {.Value = ""}
                        StatoOP.Attributes.Add("class", "ButtonClose")
                        StatoOP.Attributes.Add("title", If(Language.ContainsKey("annullato"), Language.Item("annullato"), "annullato"))
                        Colonna.Controls.Add(StatoOP)
                End Select

                ' Set after the Select, so every state cell gets the truncation class no matter
                ' which branch ran.
                Colonna.CssClass = "textTruncate"

                Riga.Cells.Add(Colonna)

                ' Colonna risultato
                Colonna = New TableCell()
                Colonna.Width = Unit.Percentage(50)
                Colonna.HorizontalAlign = HorizontalAlign.Left
                Colonna.Attributes.Add("style", "margin-right:5px")
                ' The error key for this order arrives as a request parameter named after the
                ' order key, as written by VaiFinestraErroriOpMassive. For example,
                ' 15=at_listeaperte puts the translation of at_listeaperte in row 15. An unknown
                ' or missing key shows MSG_GenericError.
                Colonna.Text = If(Language.ContainsKey((Request.Item(ordineProduzione.Chiave) & "").Trim),
                                  Language.Item((Request.Item(ordineProduzione.Chiave) & "").Trim), MSG_GenericError)
                Riga.Cells.Add(Colonna)

                ' Aggiungo la riga di dettaglio
                TableReportErrori.Rows.Add(Riga)
            Next

            Return TableReportErrori

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Versamenti massivi per gli ordini selezionati
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub VersaPrelieviMassivo()

        ' Both connections go to the same company database. DBData carries the one transaction for
        ' all orders. DBData1 is opened outside it and is only passed to
        ' AggiornaAvanzamentoOrdineProduzione. Using disposes both after the explicit closes.
        Using DBData As New OdbcConnection, DBData1 As New OdbcConnection

            Dim Transazione As OdbcTransaction = Nothing

            Try

                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                ' One transaction spans every selected order, so any failure below rolls back the
                ' postings of all orders, including those already processed.
                Transazione = DBData.BeginTransaction()

                DBData1.ConnectionString = Login.DBAziendaString
                DBData1.Open()

                Dim ordineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

                Dim ControllaLotto As Boolean = False

                ' Boolean.Parse accepts only True/False text, so any other value throws before any
                ' posting and ends in the Catch. The flag is passed to every versamento insert.
                If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") AndAlso
                    Boolean.Parse(ListaParametri.Item("USANUMORDPCOMENUMLOTTO")) Then
                    ControllaLotto = True
                End If

                ' Estraggo le fasi che sono state coinvolte dal versamento
                Dim FasiCoinvolte As New HashSet(Of Integer)

                ' A missing or blank 'keyordini' skips the loop; the empty transaction is still
                ' committed and the search view opens without an error key.
                If (Request.Item("keyordini") & "").Trim <> "" Then

                    For Each key As String In (Request.Item("keyordini") & "").Trim.Split(",")

                        ' --------------------------------
                        ' RECUPERO DATI ORDINE
                        ' --------------------------------

                        ordineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, Transazione, key, False)

                        ' Verifica della riuscita dell'aggiornamento
                        If ordineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & key)
                        ' Only orders whose produced quantity exceeds their posted quantity are
                        ' touched. Other orders are skipped with no program, phase or order
                        ' update.
                        If ordineProduzione.QuantitaProdotta > ordineProduzione.QuantitaVersata Then

                            ' --------------------------------
                            ' VERSAMENTO DEI PROGRAMMI
                            ' --------------------------------
                            Dim ColectionProgFase As ArrayList = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveOrdine(DBData, Transazione, ordineProduzione.Chiave)

                            ' Controllo la corretta riuscita della query
                            If ColectionProgFase Is Nothing Then Throw New Exception("er_RecuperaProgrammaProduzioneDaChiaveOrdine_" & ordineProduzione.Chiave)

                            For Each ProgrammaAttivita As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione In ColectionProgFase

                                ' A program with nothing left to post still has its phase recorded
                                ' and its progress updated below.
                                If ProgrammaAttivita.QuantitaProdotta > ProgrammaAttivita.QuantitaVersata Then

                                    ' Recupero le rilevazioni fittizie generate dal programma
                                    Dim ColectionRilev As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(DBData, Transazione, ProgrammaAttivita.Chiave)

                                    ' Controllo la corretta riuscita della query
                                    If ColectionRilev Is Nothing Then Throw New Exception("er_RecuperaRilevazioniDaChiaveProgramma_" & ProgrammaAttivita.Chiave)

                                    ' Creo i versamenti con quantità Prodotta - versata
                                    For Each Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In ColectionRilev

                                        ' Year > 1 excludes readings whose end time is still the
                                        ' DateTime default. Each remaining reading posts its
                                        ' outstanding amount: for example, Quantita 10 and
                                        ' QuantitaVersata 4 post 6.
                                        If Rilevazione.DataOraFine.Year > 1 AndAlso Rilevazione.Quantita > Rilevazione.QuantitaVersata Then

                                            ' A result of zero or less counts as failure and
                                            ' aborts the whole batch through the outer Catch.
                                            If FunzioniOrdiniProduzione.InserisciVersamentoProduzione(DBData, Transazione, Rilevazione.Chiave,
                                                                                                      (Rilevazione.Quantita - Rilevazione.QuantitaVersata),
                                                                                                      0, 0, New Hashtable, New Hashtable,
                                                                                                      False, False, False, ControllaLotto) <= 0 Then
                                                Throw New Exception("er_InserisciVersamentoProduzione")
                                            End If

                                        End If

                                    Next
                                End If

                                ' Salvo la fase toccata dal versamento, per poi aggiornare lo stato
                                If Not FasiCoinvolte.Contains(ProgrammaAttivita.ChiaveFase) Then
                                    FasiCoinvolte.Add(ProgrammaAttivita.ChiaveFase)
                                End If

                                ' Aggiorno lo stato del programma
                                If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoProgrammaProduzione(DBData, Transazione, ProgrammaAttivita.Chiave) Then
                                    Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_" & ProgrammaAttivita.Chiave)
                                End If

                            Next

                            ' --------------------------------
                            ' AGGIORNAMENTO STATI
                            ' --------------------------------
                            For Each chiaveFase As Integer In FasiCoinvolte
                                ' Updates run in the order programs, then phases, then the order
                                ' itself, all inside the same transaction.
                                If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoFaseDiProduzione(DBData, Transazione, chiaveFase) Then
                                    Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione_" & chiaveFase)
                                End If
                            Next

                            ' Aggiorno lo stato dell'ordine
                            If Not FunzioniOrdiniProduzione.AggiornaAvanzamentoOrdineProduzione(DBData1, DBData, Transazione, ordineProduzione.Chiave) Then
                                Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione_" & ordineProduzione.Chiave)
                            End If

                        End If

                    Next

                End If

                ' Reached only when every order succeeded. VaiRicercaOrdine("") then returns to
                ' the order search with no error key.
                Transazione.Commit()
                DBData.Close()
                DBData1.Close()

                VaiRicercaOrdine("")

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                ' Transazione is Nothing only when the failure happened before BeginTransaction,
                ' for example while opening DBData.
                If Transazione IsNot Nothing Then Transazione.Rollback()
                VaiRicercaOrdine("er_versamentomassivo")

            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
                If DBData1.State <> ConnectionState.Closed Then DBData1.Close()
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Closes (salda) each selected order in its own transaction, so a failing order does not undo
    ''' the ones before it. Failures are collected per order and shown afterwards in the error
    ''' window.
    ''' </summary>
    Private Sub ChiudiOrdiniMassivo()

        Using DBData As New OdbcConnection, DBData1 As New OdbcConnection

            Dim transazione As OdbcTransaction = Nothing

            Try

                DBData.ConnectionString = Login.DBAziendaString
                ' No transaction is opened here, unlike VersaPrelieviMassivo; each order begins
                ' its own inside the loop.
                DBData.Open()

                DBData1.ConnectionString = Login.DBAziendaString
                DBData1.Open()

                Dim ordineProduzione As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

                Dim ControllaLotto As Boolean = False

                If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") AndAlso
                    Boolean.Parse(ListaParametri.Item("USANUMORDPCOMENUMLOTTO")) Then
                    ControllaLotto = True
                End If

                ' Dichiarazioni per la gestione degli errori
                Dim containerErrori As New Dictionary(Of String, String)

                If (Request.Item("keyordini") & "").Trim <> "" Then

                    For Each key As String In (Request.Item("keyordini") & "").Trim.Split(",")

                        ' --------------------------------
                        ' RECUPERO DATI ORDINE
                        ' --------------------------------

                        ordineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, key, False)

                        ' Verifica della riuscita dell'aggiornamento
                        If ordineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & key)
                        ' Orders that are already SALDATO are skipped silently and produce no
                        ' error row.
                        If ordineProduzione.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.SALDATO Then Continue For

                        ' --------------------------------
                        ' SALDATURA ORDINI
                        ' --------------------------------
                        Try

                            ' Inizio la transazione
                            transazione = DBData.BeginTransaction

                            ' Se richiesto dal parametro bloccco il salda se le liste non sono chiuse
                            Dim ControllaListeAperte As Boolean = If(ListaParametri.ContainsKey("CONTROLLALISTEMOVAPERTE") AndAlso (ListaParametri.Item("CONTROLLALISTEMOVAPERTE") & "").Trim <> "",
                                                           Boolean.Parse(ListaParametri.Item("CONTROLLALISTEMOVAPERTE")), False)

                            If ControllaListeAperte Then
                                Dim listeMov As ArrayList =
                                   FunzioniMagazzino.RecuperaListeMovimentazioneOrdineProduzione(DBData, transazione, ordineProduzione.Chiave, True, True)
                                ' Any open movement list returned for the order blocks it with the
                                ' 'at_listeaperte' key.
                                If listeMov.Count > 0 Then Throw New Exception("at_listeaperte")
                            End If

                            ' Controllo se l'ordine è saldabile 
                            If Not FunzioniOrdiniProduzione.ControllaDatiSaldaOrdineProduzione(DBData, transazione,
                                                                                               ordineProduzione.Chiave) Then
                                ' Failure messages starting with at_ or er_ are Language keys,
                                ' translated later in the result column.
                                Throw New Exception("at_ordinenonsaldabile")
                            End If

                            ' Provo a saldare l'ordine
                            If Not FunzioniOrdiniProduzione.SaldaOrdineProduzione(DBData1, DBData, transazione, ordineProduzione.Chiave) Then
                                Throw New Exception("er_saldaordiniproduzione")
                            End If

                            transazione.Commit()
                            ' Clearing the reference after Commit keeps both Catch blocks from
                            ' rolling back a transaction that is already committed.
                            transazione = Nothing

                        Catch ex As Exception
                            ' Rollback undoes only this order's changes, and the message becomes
                            ' its error entry. Dictionary.Add throws if the same order key fails
                            ' twice in one request, which would leave this Catch and end the run
                            ' in the outer handler.
                            If transazione IsNot Nothing Then transazione.Rollback()
                            transazione = Nothing
                            Utility.LogRecord(ex, Login.Utente)
                            containerErrori.Add(ordineProduzione.Chiave, ex.Message)
                        End Try

                    Next

                End If

                DBData.Close()
                DBData1.Close()

                VaiRicercaOrdine("")

                ' The error window request is added after the search view call, and only when at
                ' least one order failed.
                If containerErrori.Count > 0 Then VaiFinestraErroriOpMassive(containerErrori)

            Catch ex As Exception
                Utility.LogRecord(ex, Login.Utente)
                If transazione IsNot Nothing Then transazione.Rollback()
                ' Uses the same 'er_versamentomassivo' key as VersaPrelieviMassivo for the search
                ' view's error.
                VaiRicercaOrdine("er_versamentomassivo")

            Finally
                ' Runs after the explicit closes too, so it only acts when an exception skipped
                ' them.
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
                If DBData1.State <> ConnectionState.Closed Then DBData1.Close()
            End Try

        End Using

    End Sub

End Class
