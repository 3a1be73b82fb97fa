' Handles the delivery step of a production-order screen: recording a delivery with its recovered
' and unrecovered scrap and lot quantities, deleting a delivery, and building the dialog where
' real scrap is split by defect. Versamenti reads the header quantities, the per-defect split and
' the "qtlt_" lot fields from the request, resolves or creates the lots, and hands everything to
' FunzioniOrdiniProduzione.InserisciVersamentoProduzione before redirecting with an ok_ or er_
' code. The scrap dialog's confirm button rebuilds a request that carries the same quantity fields
' plus difrec<key> and difnotrec<key> values, the names Versamenti reads. EliminaVersamento
' deletes inside one transaction and, in MODALITAELCO mode, also removes the linked
' velvoro_ordprz_cocate row. Every method catches its own exceptions and logs them through
' Utility.LogRecord instead of rethrowing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel.FunzioniDocumenti
Imports PWKernel.FunzioniContatti
Imports PWKernel.FunzioniAttivita.Appuntamenti
Imports PWKernel.FunzioniAttivita
Imports PWKernel.FunzioniHorizon

Imports StringFunction = PWKernel.FunzioniGenerali.StringFunction
Imports System.Web
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniOrdiniProduzione
Imports ControlliGrafici
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniAnagrafica
Imports PWKernel.FunzioniMagazzino

Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI.WebControls.WebControl
Imports System.Drawing.Drawing2D

Imports PWKernel
Imports PWKernel.FunzioniAttivita.Task
Imports PWKernel.FunzioniUtente

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    Dim FunzioniControlloQualita As FunzioniControlloQualita


    ''' <summary>
    ''' Records one production delivery for the detection in chiaverilevazione. Any exception raised
    ''' before InserisciVersamentoProduzione succeeds sends the user back to the order card with
    ''' er_versaproduzione, so nothing is half-submitted from this side.
    ''' </summary>
    Private Sub Versamenti()
        Dim ConnectionAzienda As New Odbc.OdbcConnection

        Try

            ConnectionAzienda.ConnectionString = Login.DBAziendaString
            ConnectionAzienda.Open()

            Dim QuantitaVersata As Decimal = 0
            ' An empty or missing field counts as 0. The comma is turned into a dot before parsing
            ' with FormatoDecimali, so "12,5" and "12.5" both give 12.5. Text that cannot be
            ' parsed throws and aborts the delivery.
            If (Request("quantitaversata") & "").Trim <> "" Then
                QuantitaVersata = Decimal.Parse(Request("quantitaversata").Replace(",", "."), FormatoDecimali)
            End If

            Dim QuantitaRecupate As Decimal = 0
            If (Request("quantitarecuperata") & "").Trim <> "" Then
                QuantitaRecupate = Decimal.Parse(Request("quantitarecuperata").Replace(",", "."), FormatoDecimali)
            End If

            Dim QuantitaNonRecupate As Decimal = 0
            If (Request("quantitanonrecuperata") & "").Trim <> "" Then
                QuantitaNonRecupate = Decimal.Parse(Request("quantitanonrecuperata").Replace(",", "."), FormatoDecimali)
            End If

            Dim ListaDifettositaRilevazione As Collections.ArrayList = Nothing
            ' The defect list is loaded only when there is scrap to split. The two loops below run
            ' under the same conditions, so they never iterate a list that was not loaded.
            If QuantitaRecupate > 0 OrElse QuantitaNonRecupate > 0 Then
                ListaDifettositaRilevazione = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(ConnectionAzienda, Request("chiaverilevazione"))
            End If

            Dim ListaDifettositaRecuperate As New Collections.Hashtable
            If QuantitaRecupate > 0 Then
                For Each Difettosita As Difettosita In ListaDifettositaRilevazione
                    ' Only defects whose difrec<key> field is non-blank get an entry. Blank fields
                    ' are left out rather than stored as 0, so the hashtable holds just the
                    ' defects the user filled in.
                    If (Request("difrec" & Difettosita.Chiave) & "").Trim <> "" Then
                        ' The text is parsed as Decimal and then stored in an Integer, so VB
                        ' rounds any fraction. For example, "2.5" becomes 2 and "3.5" becomes 4.
                        Dim QuantitaDif As Integer = Decimal.Parse(Request("difrec" & Difettosita.Chiave) & "")
                        ListaDifettositaRecuperate.Add(Difettosita.Chiave, QuantitaDif)
                    End If
                Next
            End If

            Dim ListaDifettositaNonRecupate As New Collections.Hashtable
            If QuantitaNonRecupate > 0 Then
                For Each Difettosita As Difettosita In ListaDifettositaRilevazione
                    ' Mirrors the recovered loop above, reading the difnotrec<key> fields into the
                    ' unrecovered table.
                    If (Request("difnotrec" & Difettosita.Chiave) & "").Trim <> "" Then
                        Dim QuantitaDif As Integer = Decimal.Parse(Request("difnotrec" & Difettosita.Chiave) & "")
                        ListaDifettositaNonRecupate.Add(Difettosita.Chiave, QuantitaDif)
                    End If
                Next
            End If

            Dim prdenum As Boolean = False
            ' Boolean.Parse accepts only "True"/"False" text in any letter case. Any other
            ' parameter value throws and aborts the delivery.
            If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") AndAlso Boolean.Parse(ListaParametri("USANUMORDPCOMENUMLOTTO")) Then
                prdenum = True
            End If

            ' Maps each bill-of-materials row key to a map of lot key to delivered quantity. This
            ' nested map is the lot breakdown passed to InserisciVersamentoProduzione.
            Dim ListaLottiDistintaOrdine As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
            Dim ListaDistinte As Collections.ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Request("chiaveordine"), "")
            ' A Nothing result is treated as a failure of the whole delivery, not as an order
            ' without components.
            If ListaDistinte Is Nothing Then Throw New Exception("er_RecuperaDistinteOrdine_" & Request("chiaveordine"))

            For Each DocDistinta As DistintaOrdine In ListaDistinte

                Dim LottoTestata As TestataLotto
                Dim ListaLottiDistinta As New Dictionary(Of Integer, Decimal)

                ' Each posted field named like qtlt_<product code>_... carries "lot code;quantity"
                ' for one lot of this component. Several fields can match the same component.
                For Each CurForm In Request.Form.AllKeys
                    If (CurForm & "").Contains("qtlt_" & DocDistinta.CodiceProdotto & "_") Then
                        LottoTestata = New TestataLotto

                        Dim ParametriCQ As ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(ConnectionAzienda, DocDistinta.CodiceProdotto)

                        ' Lots are resolved only for products with traceability. For other
                        ' products the quantity is keyed by the key of the freshly created
                        ' TestataLotto, so every untracked row of that product adds into one
                        ' entry.
                        If ParametriCQ.Tracciabilita Then
                            Dim ValoreCodiceLotto As String = (Request(CurForm).Split(";"))(0)
                            ' A lot code of "-1" skips lot resolution entirely and leaves the
                            ' fresh TestataLotto in place.
                            If (ValoreCodiceLotto & "").Trim <> "-1" Then

                                ' "fittizio" and "0" both select the product's fictitious lot. One
                                ' is created with today's date as a yyyyMMdd string only when the
                                ' lookup returns a key <= 0. It is then read back, so the delivery
                                ' always uses a lot that has been stored.
                                If (ValoreCodiceLotto & "").Trim = "fittizio" OrElse (ValoreCodiceLotto & "").Trim = "0" Then
                                    LottoTestata = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(ConnectionAzienda, DocDistinta.CodiceProdotto, TipoLotto.Fittizio, "", "")
                                    If LottoTestata.Chiave <= 0 Then
                                        Dim ChiaveNuovoLotto As Integer = FunzioniControlloQualita.InserisciTestataLotto(TipoLotto.Fittizio, "", "", DocDistinta.CodiceProdotto, DocDistinta.Magazzino, Date.Now.ToString("yyyyMMdd"), 0, 0, TipoRiferimentoOrigineLotto.Default_NessunRiferimento, 0, 0, "")
                                        If ChiaveNuovoLotto <= 0 Then Throw New Exception("er_InserisciTestataLotto_X_" & DocDistinta.Chiave)
                                        LottoTestata = FunzioniControlloQualita.RecuperaTestataLotto(ConnectionAzienda, ChiaveNuovoLotto)
                                        If LottoTestata.Chiave <= 0 Then Throw New Exception("er_InserisciTestataLotto_X_" & DocDistinta.Chiave)
                                    End If

                                Else
                                    ' The value is first tried as an internal lot code for this
                                    ' product. Failing that, it is tried as a lot key, which must
                                    ' belong to the same product; otherwise the delivery aborts.
                                    LottoTestata = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(ConnectionAzienda, ValoreCodiceLotto, DocDistinta.CodiceProdotto)
                                    If LottoTestata.Chiave <= 0 Then
                                        LottoTestata = FunzioniControlloQualita.RecuperaTestataLotto(ConnectionAzienda, ValoreCodiceLotto)
                                        If LottoTestata.Chiave <= 0 OrElse LottoTestata.CodiceProdotto <> DocDistinta.CodiceProdotto Then
                                            Throw New Exception("er_RecuperaTestataLottoDaLottoInterno_" & ValoreCodiceLotto & "_" & DocDistinta.CodiceProdotto)
                                        End If
                                    End If
                                End If

                            End If
                        End If

                        Dim ValoreQuantita As Decimal = 0

                        ' Split(";")(1) throws when the value has no semicolon, which aborts the
                        ' whole delivery with er_versaproduzione. A quantity that TryParse rejects
                        ' is dropped without any error. This parse replaces commas and uses
                        ' FormatoDecimali, like the header quantities.
                        If (Not ParametriCQ.Tracciabilita OrElse (ParametriCQ.Tracciabilita AndAlso LottoTestata.Chiave > 0)) AndAlso Decimal.TryParse(Request(CurForm).Split(";")(1).Replace(",", "."), System.Globalization.NumberStyles.Number, FormatoDecimali, ValoreQuantita) Then
                            ' Rows pointing at the same lot are summed. For example, two fields
                            ' giving 3 and 2 for lot 15 store 5 under key 15.
                            If ListaLottiDistinta.ContainsKey(LottoTestata.Chiave) Then
                                ListaLottiDistinta(LottoTestata.Chiave) += ValoreQuantita
                            Else
                                ListaLottiDistinta.Add(LottoTestata.Chiave, ValoreQuantita)
                            End If
                        End If

                    End If
                Next

                ' Components with no accepted lot rows are left out of the map entirely, instead
                ' of being sent with an empty breakdown.
                If ListaLottiDistinta.Count > 0 Then
                    ListaLottiDistintaOrdine.Add(DocDistinta.Chiave, ListaLottiDistinta)
                End If

            Next

            ' A result <= 0 is treated as a failed insert and goes to the catch, which redirects
            ' with er_versaproduzione.
            If FunzioniOrdiniProduzione.InserisciVersamentoProduzione(Request("chiaverilevazione"), QuantitaVersata, QuantitaRecupate, QuantitaNonRecupate, ListaDifettositaRecuperate, ListaDifettositaNonRecupate, True, True, True, prdenum, False, ListaLottiDistintaOrdine) <= 0 Then
                Throw New Exception("er_InserisciVersamentoProduzione")
            End If

            ' The connection is closed before the redirect; the Finally block only closes it when
            ' an earlier step left it open.
            ConnectionAzienda.Close()

            VaiSchedaOrdine("ok_versaproduzione")


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_versaproduzione")
            Exit Sub

        Finally
            If ConnectionAzienda.State <> Data.ConnectionState.Closed Then ConnectionAzienda.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Deletes the delivery in chiaveversamento. The transactional connection and the separate log
    ''' connection are both passed to EliminaVersamentoProduzione; work sent through the log
    ''' connection cannot be part of Transazione, so it is not undone by the rollback below.
    ''' </summary>
    Private Sub EliminaVersamento()
        Dim ConnectionAzienda As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Dim ConnectionAziendaLog As New Odbc.OdbcConnection

        Try

            ConnectionAzienda.ConnectionString = Login.DBAziendaString
            ConnectionAzienda.Open()
            Transazione = ConnectionAzienda.BeginTransaction()

            ConnectionAziendaLog.ConnectionString = Login.DBAziendaString
            ConnectionAziendaLog.Open()


            ' A False result is turned into an exception so that the catch rolls back the
            ' transaction.
            If FunzioniOrdiniProduzione.EliminaVersamentoProduzione(ConnectionAziendaLog, ConnectionAzienda, Transazione, Request("chiaveversamento"), True, True, True) = False Then
                Throw New Exception("er_EliminaVersamentoProduzione")
            End If

            ' In MODALITAELCO mode, the linked row is deleted inside the same transaction, so it
            ' commits or rolls back together with the delivery deletion.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                Dim Query As String = "DELETE FROM velvoro_ordprz_cocate WHERE CHIAVEVERSAMENTO=?"
                Dim cmd As New Odbc.OdbcCommand(Query, ConnectionAzienda, Transazione)
                ' CInt throws on a non-numeric key, which also leads to the rollback.
                cmd.Parameters.AddWithValue("@chiaveversamento", CInt(Request("chiaveversamento")))
                Dim NumeroRecordEliminati = cmd.ExecuteNonQuery()
                ' Deleting zero rows is accepted. More than one deleted row throws, and the
                ' rollback restores every deleted row.
                If NumeroRecordEliminati > 1 Then Throw New Exception("er_confermecarichiterzistaelco")
            End If

            Transazione.Commit()
            ConnectionAzienda.Close()
            ConnectionAziendaLog.Close()

            ' After the commit, MODALITAELCO mode keeps the user on the deliveries window and adds
            ' a message window keyed at_eliminamovimentosuas400. Otherwise the user returns to the
            ' order card with no message code.
            If ListaParametri.ContainsKey("MODALITAELCO") AndAlso Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                GeneraWindowVersamenti()
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_eliminamovimentosuas400", Request, "", "", "", "", "", ""))
            Else
                VaiSchedaOrdine("")
            End If

        Catch ex As Exception
            ' On failure nothing is committed on the transactional connection. The deliveries
            ' window is rebuilt instead of redirecting, and no error code reaches the page.
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            GeneraWindowVersamenti()

        Finally
            If ConnectionAzienda.State <> System.Data.ConnectionState.Closed Then ConnectionAzienda.Close()
            If ConnectionAziendaLog.State <> System.Data.ConnectionState.Closed Then ConnectionAziendaLog.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the 900x300 real-scrap dialog and registers its keyboard handling. Like the other
    ''' builders here, it shows the language key itself when no translation exists.
    ''' </summary>
    Private Sub GeneraWindowScartiReali()
        Try

            Dim Window As New WebWindow.WebWindow(Login, "windowscartireali", True, Request("container2"))
            If Language.ContainsKey("scartieffettivi") Then
                Window.Title = Language("scartieffettivi")
            Else
                Window.Title = "scartieffettivi"
            End If
            Window.Width = 900
            Window.Height = 300

            GeneraWindowScartiReali_Tabella(Window)

            ' Appends script that switches off both key lists registered below under the same ids,
            ' "windowscartireali" and "toolwindowscartireali", when the window closes.
            Window.OnCloseWindow = Window.OnCloseWindow & "DeActivateActionKeyList('windowscartireali');DeActivateFunctionKeyList('toolwindowscartireali');"
            Me.Controls.Add(Window)


            Dim ListKeys As New KeyboardManager.KeyboardButtonsListAction
            ' The Enter key targets the confirm button, whose client id is this control's ClientID
            ' plus "_ButtonConferma" because the button has ID "ButtonConferma".
            ListKeys.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ActionKeys As New KeyboardManager(Login, ListKeys, "windowscartireali")
            Me.Controls.Add(ActionKeys)

            Dim FunctionKeys As New KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowscartireali")
            Me.Controls.Add(FunctionKeys)

            ' Two empty DIVs with ids Container4 and Container5 are added after the window and its
            ' key managers.
            Dim Div1 As New HtmlGenericControl("DIV")
            Div1.ID = "Container4"
            Me.Controls.Add(Div1)

            Dim Div2 As New HtmlGenericControl("DIV")
            Div2.ID = "Container5"
            Me.Controls.Add(Div2)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Exit Sub

        End Try
    End Sub

    ''' <summary>
    ''' Lays out the dialog body in three rows: a summary of the quantities to split, the scrolling
    ''' defect grid between 80-pixel spacer cells, and the confirm button. An exception after the
    ''' header is added leaves the window with the header only, since the error is just logged.
    ''' </summary>
    Private Sub GeneraWindowScartiReali_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim ConnectionAzienda As New Odbc.OdbcConnection

        Try
            ConnectionAzienda.ConnectionString = Login.DBAziendaString
            ConnectionAzienda.Open()
            GeneraWindowScartiReali_Tabella_Intestazione(Window)

            Dim RilevazioneOre As RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(ConnectionAzienda, Request("chiaverilevazione"))
            ' A key <= 0 is treated as a missing detection. The defect list is then loaded by the
            ' detection's key, not by the raw request value.
            If RilevazioneOre.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")

            Dim ListaDifettositaRilevazione As Collections.ArrayList = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(ConnectionAzienda, RilevazioneOre.Chiave)

            Dim Tabella As New Table
            Tabella.Width = Unit.Percentage(100)
            Tabella.CssClass = "InTable"

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "BlueCell"
            Cella.ColumnSpan = 3
            Cella.Text = "<br> "
            If Language.ContainsKey("qtadarecuperare") Then
                Cella.Text &= Language("qtadarecuperare")
            Else
                Cella.Text &= "qtadarecuperare"
            End If
            If (Request("quantitarecuperata") & "").Trim <> "" Then
                ' The request's quantity is parsed as in Versamenti and shown with no decimals. An
                ' unparsable value throws here and stops the table from being built.
                Cella.Text &= ": " & Decimal.Parse(Request("quantitarecuperata").Replace(",", "."), FormatoDecimali).ToString("N0")
            Else
                Cella.Text &= ": 0"
            End If
            Cella.Text &= "  "
            If Language.ContainsKey("qtadanonrecuperare") Then
                Cella.Text &= Language("qtadanonrecuperare")
            Else
                Cella.Text &= "qtadanonrecuperare"
            End If
            If (Request("quantitanonrecuperata") & "").Trim <> "" Then
                Cella.Text &= ": " & Decimal.Parse(Request("quantitanonrecuperata").Replace(",", "."), FormatoDecimali).ToString("N0")
            Else
                Cella.Text &= ": 0"
            End If
            Cella.Text &= "<br><br>"
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)


            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Pixel(80)
            Cella.Text = ""
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Pixel(740)
            Dim TotaleVersamento As Decimal = 0
            Dim Scroller As New ScrollTable(Login, Me.ClientID, "scrolldifettosita", 130, True, 600, True, True)
            Scroller.Header = GeneraWindowScartiReali_Tabella_Header()
            Scroller.Body = GeneraWindowScartiReali_Tabella_Dati(ConnectionAzienda, ListaDifettositaRilevazione)
            Cella.Controls.Add(Scroller)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Pixel(80)
            Cella.Text = ""
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.HorizontalAlign = HorizontalAlign.Right


            Dim Button As New System.Web.UI.HtmlControls.HtmlInputButton
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                Button.Value = Language("conferma")
            Else
                Button.Value = "conferma"
            End If


            ' Every request value is escaped with Uri.EscapeDataString. The resulting string is
            ' later placed inside a single-quoted JavaScript literal in the button's onclick.
            Dim Url As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            Url &= "&confermato=true2"
            Url &= "&chiaveordine=" & Uri.EscapeDataString(Request("chiaveordine") & "")
            Url &= "&chiavefase=" & Uri.EscapeDataString(Request("chiavefase") & "")
            Url &= "&chiaverilevazione=" & Uri.EscapeDataString(Request("chiaverilevazione") & "")
            Url &= "&quantitaversata=" & Uri.EscapeDataString(Request("quantitaversata") & "")
            Url &= "&quantitarecuperata=" & Uri.EscapeDataString(Request("quantitarecuperata") & "")
            Url &= "&quantitanonrecuperata=" & Uri.EscapeDataString(Request("quantitanonrecuperata") & "")
            For Each Difettosita As Difettosita In ListaDifettositaRilevazione
                ' Each fragment closes the JavaScript literal, appends the URI-encoded current
                ' value of a text box, and reopens the literal. For defect key 7, for example,
                ' this adds "&difrec7=" followed by the contents of the element
                ' ClientID_TextDifRec7 read at click time.
                Url &= "&difrec" & Difettosita.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextDifRec" & Difettosita.Chiave & "').value)+'"
                Url &= "&difnotrec" & Difettosita.Chiave & "='+ encodeURIComponent($('" & Me.ClientID & "_TextDifNotRec" & Difettosita.Chiave & "').value)+'"
            Next

            GeneraUrl(Url, True, True, True)
            ' container2 is JavaScript-encoded because it sits in its own quoted argument of
            ' AjaxExecute. The Url is not encoded, so that its embedded concatenations still run.
            Button.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowscartireali');")
            Cella.Controls.Add(Button)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)


            Window.Controls.Add(Tabella)

            ConnectionAzienda.Close()


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Exit Sub

        Finally
            If ConnectionAzienda.State <> Data.ConnectionState.Closed Then ConnectionAzienda.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Adds the dialog's top row: the user's icon, taken from Login.Icona as a CSS class, next to
    ''' the explanatory text.
    ''' </summary>
    Private Sub GeneraWindowScartiReali_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3


            Dim Riga As New TableRow

            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim MyImg As New HtmlGenericControl("DIV")
            MyImg.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(MyImg)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            If Language.ContainsKey("spiegazionescartieffettivi") Then
                Cella.Text = Language("spiegazionescartieffettivi")
            Else
                Cella.Text = "spiegazionescartieffettivi"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Exit Sub

        End Try
    End Sub

    ''' <summary>
    ''' Returns the header row for the defect grid's six columns, with widths 40, 10, 10, 10, 15 and
    ''' 15 percent, summing to 100. On failure it returns Nothing, and that Nothing is what the
    ''' caller assigns as the scroller header.
    ''' </summary>
    Private Function GeneraWindowScartiReali_Tabella_Header() As Table
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0


            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"

            Dim Cella As New TableHeaderCell
            Cella.Width = Unit.Percentage(40)
            If Language.ContainsKey("difettosita") Then
                Cella.Text = Language("difettosita")
            Else
                Cella.Text = "difettosita"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("totale") Then
                Cella.Text = Language("totale")
            Else
                Cella.Text = "totale"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("qtarec") Then
                Cella.Text = Language("qtarec")
            Else
                Cella.Text = "qtarec"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("qtanonrec") Then
                Cella.Text = Language("qtanonrec")
            Else
                Cella.Text = "qtanonrec"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(15)
            If Language.ContainsKey("recupera") Then
                Cella.Text = Language("recupera")
            Else
                Cella.Text = "recupera"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(15)
            If Language.ContainsKey("nonrecupara") Then
                Cella.Text = Language("nonrecupara")
            Else
                Cella.Text = "nonrecupara"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)


            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
