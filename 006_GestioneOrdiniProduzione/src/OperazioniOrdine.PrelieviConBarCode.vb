' Handles barcode-driven material withdrawals for a production order inside a web user control. A
' scanned label is matched to an open bill-of-materials line, the quantity it can cover is worked
' out from lot stock and earlier scans, and a pending scan record is stored. The same pending
' records are listed in a window body with a delete button on each row, and they can be removed
' one at a time, confirmed for every line of the order, or discarded for the session. Each writing
' method uses one ODBC transaction per request and commits only at the end. The footer builds the
' barcode box and confirm button, whose Ajax posts send the order key and the barcode back to the
' page.
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Label helper used by both the add handler and the table body to turn a barcode or a label
    ''' key into an Etichetta.
    ''' </summary>
    Private FunzioniEtichette As PWKernel.FunzioniEtichette

#Region "funzionichiamatedalladecodificadellaquery"
    ''' <summary>
    ''' Records one barcode scan against the current order. Problems the user can fix go into Errore
    ''' and show in the refreshed window. Configuration and database failures throw, roll back and
    ''' are only logged, and in that case the window is not regenerated.
    ''' </summary>
    Private Sub AggiungiPrelievoConBarCode()
        Dim DBData As New Odbc.OdbcConnection
        Dim Trans As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Every lookup and the final insert run inside this transaction, so the availability
            ' check and the new scan record see the same data.
            Trans = DBData.BeginTransaction
            ' Stays empty on success; otherwise it holds a language key that the footer turns into
            ' a red message row.
            Dim Errore As String = ""
            ' A missing or blank barcode only yields a message; no database lookup or warehouse
            ' check is made.
            If (Request.Item("barcode") Is Nothing OrElse Request.Item("barcode").Trim = "") Then
                Errore = "at_nessunaetichettaselezionata"
            Else
                ' The transit warehouse is mandatory: a missing or blank company parameter aborts
                ' the request through the catch block instead of producing a user message.
                Dim MagazzinoTransito As String = ""
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") Then
                    If (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                        MagazzinoTransito = CStr(Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE"))
                    Else
                        Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                    End If
                Else
                    Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                End If

                ' Resolves the scanned text to a label; a key of zero or less means the barcode is
                ' not recognised.
                Dim Etichetta As PWKernel.FunzioniEtichette.Etichetta = FunzioniEtichette.RecuperaEtichetta(DBData, Trans, Request.Item("barcode"))
                If Etichetta.Chiave > 0 Then

                    ' Quantity still to withdraw for the matched line, first set to ordered minus
                    ' already withdrawn and later reduced by pending scans.
                    Dim RestoPrelievoProdotto As Decimal = 0
                    Dim DistintaOrdineProdotto As DistintaOrdine = Nothing
                    Dim DistinteOrdine As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, Trans, CInt(Request.Item("chiaveordine")), "")
                    ' There is no Exit For, so when several unsettled lines carry the same
                    ' product, the last one in the list receives the scan.
                    For Each DistintaOrdine As DistintaOrdine In DistinteOrdine
                        If Not DistintaOrdine.SaldaRigaDistinta AndAlso DistintaOrdine.CodiceProdotto = Etichetta.CodiceProdotto Then
                            DistintaOrdineProdotto = DistintaOrdine
                            RestoPrelievoProdotto = DistintaOrdine.Quantita - DistintaOrdine.QuantitaPrelevata
                        End If
                    Next

                    If DistintaOrdineProdotto.Chiave > 0 Then
                        ' Pending scans already recorded for this line, used both for the
                        ' duplicate check and for the quantity arithmetic below.
                        Dim Rilevazioni As ArrayList = FunzioniControlloQualita.RecuperaRilevazioneBarcodeXPrelievoDaChiaveDestinazione(DBData, Trans, FunzioniControlloQualita.TipoDestinazionePrelievo.versoproduzione, DistintaOrdineProdotto.Chiave)

                        Dim EsisteRilevazione As Boolean = False
                        ' A label may be scanned only once per line; a repeat scan yields
                        ' at_etichettagiarilevata.
                        For Each Rilevazione As FunzioniControlloQualita.RilevazioneBarcodeXPrelievo In Rilevazioni
                            If Rilevazione.ChiaveEtichetta = Etichetta.Chiave Then
                                EsisteRilevazione = True
                                Exit For
                            End If
                        Next
                        If Not EsisteRilevazione Then
                            ' The lot header is required; a label without one throws instead of
                            ' returning a message.
                            Dim TestataLotto As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Trans, Etichetta.ChiaveTestataLotto)
                            If Not TestataLotto.Chiave > 0 Then
                                Throw New Exception("er_TestataLotto")
                            End If
                            If TestataLotto.Chiave > 0 Then

                                ' Stock is looked for first in the transit warehouse. When no
                                ' record is found there, or it has nothing available, the
                                ' warehouse of the order line is tried instead.
                                Dim GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, Trans, TestataLotto.Chiave, MagazzinoTransito)
                                If GiacenzaLotto.Chiave <= 0 OrElse Not GiacenzaLotto.QuantitaDisponibile > 0 Then
                                    GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, Trans, TestataLotto.Chiave, DistintaOrdineProdotto.Magazzino)
                                End If

                                If GiacenzaLotto.Chiave > 0 Then
                                    Dim DisponibilitaLotto As Decimal = GiacenzaLotto.QuantitaDisponibile
                                    ' Two running subtractions happen here. Only scans in state
                                    ' "S" on this same stock record reduce lot availability, while
                                    ' every scan of the same product reduces the remaining need,
                                    ' whatever its state. Example: 50 available with 20 already in
                                    ' "S" scans leaves 30.
                                    For Each Rilevazione As FunzioniControlloQualita.RilevazioneBarcodeXPrelievo In Rilevazioni
                                        If Rilevazione.ChiaveLottoPrelievo = GiacenzaLotto.Chiave Then
                                            If Rilevazione.Stato = "S" Then
                                                DisponibilitaLotto -= Rilevazione.QuantitaPrelevata
                                            End If
                                        End If
                                        If Rilevazione.CodiceProdotto = Etichetta.CodiceProdotto Then
                                            RestoPrelievoProdotto -= Rilevazione.QuantitaPrelevata
                                        End If
                                    Next
                                    ' With nothing left in the lot after pending scans, no record
                                    ' is written and at_quantitalottonondisponibile is shown.
                                    If DisponibilitaLotto > 0 Then
                                        Dim QuantitaMaxprelevabile As Decimal = 0
                                        ' The upper bound is the smaller of lot availability and
                                        ' label availability; for example, 30 left in the lot and
                                        ' 25 on the label gives 25.
                                        If DisponibilitaLotto > Etichetta.QuantitaDisponibile Then
                                            QuantitaMaxprelevabile = Etichetta.QuantitaDisponibile
                                        Else
                                            QuantitaMaxprelevabile = DisponibilitaLotto
                                        End If
                                        Dim QuantitaPrelievo As Decimal = 0
                                        ' The final quantity is the smaller of that bound and the
                                        ' remaining need. Example: a line of 40 with 10 withdrawn
                                        ' and 10 pending leaves 20, so a bound of 25 becomes 20. A
                                        ' remaining need of zero or less leaves the quantity at 0,
                                        ' and the scan is still recorded.
                                        If QuantitaMaxprelevabile > RestoPrelievoProdotto Then
                                            If RestoPrelievoProdotto > 0 Then
                                                QuantitaPrelievo = RestoPrelievoProdotto
                                            End If
                                        Else
                                            QuantitaPrelievo = QuantitaMaxprelevabile
                                        End If

                                        ' Inserts the pending scan linking order line, label,
                                        ' stock record and product; a non-positive key counts as a
                                        ' failure and rolls everything back.
                                        Dim ChiavePrelievoBarCode As Integer = FunzioniControlloQualita.InserisciRilevazioneBarcodeXPrelievo(DBData, Trans, FunzioniControlloQualita.TipoDestinazionePrelievo.versoproduzione, DistintaOrdineProdotto.Chiave, Etichetta.Chiave, GiacenzaLotto.Chiave, Etichetta.CodiceProdotto, QuantitaPrelievo)
                                        If ChiavePrelievoBarCode <= 0 Then
                                            Throw New Exception("er_InserisciRilevazioneBarcodeXPrelievo")
                                        End If
                                    Else
                                        Errore = "at_quantitalottonondisponibile"
                                    End If
                                Else
                                    ' No stock record was found in either warehouse.
                                    Errore = "at_quantitalottonondisponibile"
                                End If
                            Else
                                Errore = "at_etichettasenzalotto"
                            End If
                        Else
                            Errore = "at_etichettagiarilevata"
                        End If
                    Else
                        ' Reported when the selected order line has no positive key.
                        Errore = "at_articolononnecessario"
                    End If
                Else
                    ' The barcode did not resolve to a known label.
                    Errore = "at_etichettanonvalida"
                End If
            End If

            ' The commit runs even when only a message was set, in which case nothing was written;
            ' the window is then rebuilt so the user sees either the new row or the error.
            Trans.Commit()
            DBData.Close()
            GeneraWindowPrelievoPerProduzioneConBarCode(Errore)
        Catch ex As Exception
            ' Trans is still Nothing if opening the connection failed, so the rollback is guarded.
            If Trans IsNot Nothing Then
                Trans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closing here covers the exception path; after a successful run the connection is
            ' already closed.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes one pending scan chosen by chiaveprelievo, the key embedded in each row's delete
    ''' button. On success the window is redrawn with no message; on failure the exception is only
    ''' logged.
    ''' </summary>
    Private Sub EliminaPrelievoConBarcode()
        Try
            Dim Ris As Boolean = FunzioniControlloQualita.EliminaRilevazioneBarcodeXPrelievo(CInt(Request.Item("chiaveprelievo")), False)

            If Ris = False Then
                Throw New Exception("er_EliminaRilevazioneBarcodeXPrelievo")
            Else
                GeneraWindowPrelievoPerProduzioneConBarCode("")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the pending scans of every line of the order into actual withdrawals. All lines share
    ''' one transaction, so a single failing line undoes the confirmations already made for the
    ''' other lines.
    ''' </summary>
    Private Sub ConfermaPrelieviConBarcode()
        Dim DBData As New Odbc.OdbcConnection
        Dim Trans As Odbc.OdbcTransaction = Nothing
        ' Second connection with no transaction, passed to the confirm call alongside the
        ' transactional one.
        Dim DBDati As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Trans = DBData.BeginTransaction

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            Dim Distinte As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBData, Trans, CInt(Request.Item("chiaveordine")), "")
            For Each DistintaOrdine As DistintaOrdine In Distinte
                ' Each line is confirmed against its own warehouse.
                If Not FunzioniControlloQualita.ConfermaRilevazioneBarcodeXPrelievo(DBDati, DBData, Trans, FunzioniControlloQualita.TipoDestinazionePrelievo.versoproduzione, DistintaOrdine.Chiave, DistintaOrdine.Magazzino, 0) Then
                    Throw New Exception("er_ConfermaRilevazioneBarcodeXPrelievo")
                End If
            Next

            Trans.Commit()
            DBData.Close()
            DBDati.Close()

            ' After the commit the user goes back to the order sheet; on failure the same
            ' navigation carries er_confermaprelievi.
            VaiSchedaOrdine("")
        Catch ex As Exception
            If Trans IsNot Nothing Then
                Trans.Rollback()
            End If
            VaiSchedaOrdine("er_confermaprelievi")
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Discards every pending scan of the current session and returns to the order sheet, passing
    ''' er_chiusura when the delete throws or returns False.
    ''' </summary>
    Private Sub ChiusuraPrelieviConBarCode()
        Try
            Dim Ris As Boolean = FunzioniControlloQualita.EliminaRilevazioniBarcodeXPrelievoInSospeso(False, Login.SessionID)

            If Ris = False Then
                Throw New Exception("er_EliminaRilevazioniBarcodeXPrelievoInSospeso")
            Else
                VaiSchedaOrdine("")
            End If
        Catch ex As Exception
            VaiSchedaOrdine("er_chiusura")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window listing subcontract orders generated from a phase. It is sized 800 by 400,
    ''' placed in the container named by the container2 parameter, and its table is filled by the
    ''' _Tabella helper.
    ''' </summary>
    Private Sub GeneraWindowOrdiniContoLavoroDaFase()
        Try
            Dim WindowOrdiniContoLavoroDaFase As New WebWindow.WebWindow(Login, "windowordinicontolavorodafase", True, Request.Item("container2"))
            ' Titles fall back to the raw language key when no translation exists, the same
            ' pattern used for every caption in this file.
            If Language.ContainsKey("ordinicontolavorodafase") Then
                WindowOrdiniContoLavoroDaFase.Title = Language.Item("ordinicontolavorodafase")
            Else
                WindowOrdiniContoLavoroDaFase.Title = "ordinicontolavorodafase"
            End If
            WindowOrdiniContoLavoroDaFase.Width = 800
            WindowOrdiniContoLavoroDaFase.Height = 400

            GeneraWindowOrdiniContoLavoroDaFase_Tabella(WindowOrdiniContoLavoroDaFase)

            ' Closing the window disables its action and function key lists, so keystrokes stop
            ' reaching it.
            WindowOrdiniContoLavoroDaFase.OnCloseWindow = "DeActivateActionKeyList('windowordinicontolavorodafase');" &
                                                          "DeActivateFunctionKeyList('toolwindowordinicontolavorodafase');"

            Me.Controls.Add(WindowOrdiniContoLavoroDaFase)

            'Creo il Keyboard Manager
            Dim AzioneTastiera As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client id formed by this control's ClientID plus
            ' _ButtonConferma, which matches a button with ID ButtonConferma such as the one the
            ' footer below creates.
            AzioneTastiera.EnterKey = ClientID & "_ButtonConferma"
            Dim KeyboardManager As New ControlliGrafici.KeyboardManager(Login, AzioneTastiera, "windowordinicontolavorodafase")
            Me.Controls.Add(KeyboardManager)

            'Creo Container4 per ToolBar
            Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            'Creo Container5 per ListBox
            Container = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region


#Region "generawindowprelievoperproduzioneconbarcode"

    ''' <summary>
    ''' Builds the body grid: one header row for each visible order line, followed by one white row
    ''' for each pending scan of that line, each with a delete button. If any lookup fails,
    ''' including a scan whose label or lot header can no longer be found, it logs and returns
    ''' Nothing.
    ''' </summary>
    Private Function GeneraWindowPrelievoPerProduzioneConBarCode_Tabella_Body(ByRef DBData As Odbc.OdbcConnection, ByVal ListaDistinta As ArrayList) As Web.UI.WebControls.Table
        Try
            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CssClass = "CoolGridSmall"

            ' Phases are loaded once and checked for each line, to hide components tied to an
            ' external phase.
            Dim FasiProduzione As List(Of FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(DBData, CInt(Request.Item("chiaveordine")))

            For Each Obj As DistintaOrdine In ListaDistinta
                Dim DistintaOrdine As DistintaOrdine = CType(Obj, DistintaOrdine)
                Dim TestodaVisualizzare As Boolean = True
                ' Settled lines and lines whose associated phase is an external operation are left
                ' out; a line whose phase code matches no loaded phase stays visible.
                If DistintaOrdine.SaldaRigaDistinta Then
                    TestodaVisualizzare = False
                ElseIf (DistintaOrdine.FaseProduzioneAssociata & "").Trim <> "" Then
                    For Each FaseProduzione As FasediProduzione In FasiProduzione
                        If FaseProduzione.CodiceFase = DistintaOrdine.FaseProduzioneAssociata AndAlso FaseProduzione.OperazioneEsterna Then
                            TestodaVisualizzare = False
                        End If
                    Next
                End If
                If TestodaVisualizzare Then
                    Dim RigaTabella As New Web.UI.WebControls.TableRow

                    Dim CellaTabella As New Web.UI.WebControls.TableCell
                    ' Column widths of 39, 10, 39, 10 and 2 add up to 100 percent. The header row
                    ' fills the first two columns and the scan rows the last three, so both kinds
                    ' of row share one five-column layout.
                    CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(39)
                    CellaTabella.Text = DistintaOrdine.CodiceProdotto & " - " & DistintaOrdine.DescrizioneProdotto
                    RigaTabella.Cells.Add(CellaTabella)

                    CellaTabella = New Web.UI.WebControls.TableCell
                    CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(10)
                    CellaTabella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                    CellaTabella.Text = DistintaOrdine.Quantita.ToString("N2")
                    RigaTabella.Cells.Add(CellaTabella)

                    CellaTabella = New Web.UI.WebControls.TableCell
                    CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(39)
                    CellaTabella.Text = ""
                    RigaTabella.Cells.Add(CellaTabella)

                    CellaTabella = New Web.UI.WebControls.TableCell
                    CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(10)
                    CellaTabella.Text = ""
                    RigaTabella.Cells.Add(CellaTabella)

                    CellaTabella = New Web.UI.WebControls.TableCell
                    CellaTabella.Width = Web.UI.WebControls.Unit.Percentage(2)
                    CellaTabella.Text = ""
                    RigaTabella.Cells.Add(CellaTabella)

                    Tabella.Rows.Add(RigaTabella)

                    ' This overload takes no transaction, unlike the one used when adding a scan.
                    Dim Rilevazioni As ArrayList = FunzioniControlloQualita.RecuperaRilevazioneBarcodeXPrelievoDaChiaveDestinazione(DBData, FunzioniControlloQualita.TipoDestinazionePrelievo.versoproduzione, DistintaOrdine.Chiave)
                    For Each Obj1 As PWKernel.FunzioniControlloQualita.RilevazioneBarcodeXPrelievo In Rilevazioni

                        Dim RilevazioneBarcodeXPrelievo As PWKernel.FunzioniControlloQualita.RilevazioneBarcodeXPrelievo = CType(Obj1, PWKernel.FunzioniControlloQualita.RilevazioneBarcodeXPrelievo)

                        ' The label is fetched again from the key stored on the scan; a missing
                        ' label aborts the whole table.
                        Dim Etichetta As PWKernel.FunzioniEtichette.Etichetta = FunzioniEtichette.RecuperaEtichetta(DBData, CStr(RilevazioneBarcodeXPrelievo.ChiaveEtichetta))
                        If Etichetta.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaEtichetta")
                        End If

                        ' Scans whose label belongs to a different product are skipped and not
                        ' shown.
                        If Etichetta.CodiceProdotto = DistintaOrdine.CodiceProdotto Then
                            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBData, Etichetta.ChiaveTestataLotto)
                            If TestataLotto.Chiave <= 0 Then
                                Throw New Exception("er_RecuraTestataLotto")
                            End If

                            RigaTabella = New Web.UI.WebControls.TableRow
                            RigaTabella.CssClass = "WhiteRow"

                            CellaTabella = New Web.UI.WebControls.TableCell
                            CellaTabella.Text = ""
                            RigaTabella.Cells.Add(CellaTabella)

                            CellaTabella = New Web.UI.WebControls.TableCell
                            CellaTabella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                            CellaTabella.Text = ""
                            RigaTabella.Cells.Add(CellaTabella)

                            CellaTabella = New Web.UI.WebControls.TableCell
                            CellaTabella.Text = "Lotto interno " & TestataLotto.LottoInterno & " Lotto esterno " & TestataLotto.LottoEsterno
                            RigaTabella.Cells.Add(CellaTabella)

                            CellaTabella = New Web.UI.WebControls.TableCell
                            CellaTabella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                            CellaTabella.Text = RilevazioneBarcodeXPrelievo.QuantitaPrelevata.ToString("N2")
                            RigaTabella.Cells.Add(CellaTabella)

                            CellaTabella = New Web.UI.WebControls.TableCell
                            ' The query string is rebuilt from the current request with each
                            ' incoming value escaped; chiaveprelievo is an integer and is appended
                            ' as is.
                            Dim Url As String = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
                            Url &= "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
                            Url &= "&azione=" & Uri.EscapeDataString(Request.Item("azione") & "")
                            Url &= "&chiaveordine=" & Uri.EscapeDataString(Request.Item("chiaveordine") & "")
                            Url &= "&chiaveprelievo=" & CStr(RilevazioneBarcodeXPrelievo.Chiave)
                            GeneraUrl(Url, True, True, False)

                            Dim ButtonElimina As New System.Web.UI.HtmlControls.HtmlInputButton
                            ButtonElimina.Attributes.Add("class", "ButtonDelete")
                            ' The language key keeps the spelling "eleiminaprelievo", so
                            ' translations must use that same spelling.
                            If Language.ContainsKey("eleiminaprelievo") Then
                                ButtonElimina.Attributes.Add("title", Language.Item("eleiminaprelievo"))
                            Else
                                ButtonElimina.Attributes.Add("title", "eleiminaprelievo")
                            End If
                            ' The delete click posts confermato=eliminaprelievo with the scan key,
                            ' and the returned window replaces the one in container2. The
                            ' container name is JavaScript-encoded because it sits inside a quoted
                            ' script argument.
                            ButtonElimina.Attributes.Add("onclick", "DeActivateActionKeyList('windowprelievoperproduzioneconbarcode');" &
                                                                      "DeActivateFunctionKeyList('toolwindowprelievoperproduzioneconbarcode');" &
                                                                      "AjaxExecute('" & Url & "&confermato=eliminaprelievo','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowprelievoperproduzioneconbarcode');")
                            CellaTabella.Controls.Add(ButtonElimina)
                            RigaTabella.Cells.Add(CellaTabella)

                            Tabella.Rows.Add(RigaTabella)

                        End If
                    Next
                End If
            Next

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the footer: a spacer row, an optional red error row, the barcode input and the
    ''' confirm button, all posting back with the order key.
    ''' </summary>
    Private Function GeneraWindowPrelievoPerProduzioneConBarCode_Tabella_Footer(ByRef DBData As Odbc.OdbcConnection, ByVal Errore As String) As Web.UI.WebControls.Table
        Try
            '*** TABELLA BUTTON ***
            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)

            Dim RigaTabella As New Web.UI.WebControls.TableRow
            Dim CellaTabella As New Web.UI.WebControls.TableCell
            CellaTabella.ColumnSpan = 2
            CellaTabella.Text = "&nbsp;"
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            Dim Url As String = "app=" & Uri.EscapeDataString(Request.Item("app") & "")
            Url &= "&page=" & Uri.EscapeDataString(Request.Item("page") & "")
            Url &= "&azione=" & Uri.EscapeDataString(Request.Item("azione") & "")
            Url &= "&chiaveordine=" & Uri.EscapeDataString(Request.Item("chiaveordine") & "")
            ' This fragment closes the script string, appends the current value of the barcode box
            ' encoded with encodeURIComponent, and reopens the string. As a result, the barcode is
            ' read when the post is made, not when the page is generated.
            Url &= "&barcode='+ encodeURIComponent($('" & ClientID & "_TextBarCode').value)+'"
            GeneraUrl(Url, True, True, False)


            ' Errore is a language key from the add handler; keys with no translation are shown
            ' verbatim.
            If (Errore & "").Trim <> "" Then
                RigaTabella = New Web.UI.WebControls.TableRow
                CellaTabella = New Web.UI.WebControls.TableCell
                CellaTabella.ColumnSpan = 2
                CellaTabella.CssClass = "RedCell"
                If Language.ContainsKey(Errore) Then
                    CellaTabella.Text = Language.Item(Errore)
                Else
                    CellaTabella.Text = Errore
                End If
                RigaTabella.Cells.Add(CellaTabella)
                Tabella.Rows.Add(RigaTabella)
            End If

            RigaTabella = New Web.UI.WebControls.TableRow
            CellaTabella = New Web.UI.WebControls.TableCell
            CellaTabella.Width = Web.UI.WebControls.Unit.Pixel(140)
            If Language.ContainsKey("letturabarcode") Then
                CellaTabella.Text = Language.Item("letturabarcode")
            Else
                CellaTabella.Text = "letturabarcode"
            End If
            RigaTabella.Cells.Add(CellaTabella)

            CellaTabella = New Web.UI.WebControls.TableCell
            Dim TextBarCode As New Web.UI.WebControls.TextBox
            ' The fixed ID is what the script fragment above builds on when it reads the box by
            ' ClientID plus _TextBarCode.
            TextBarCode.ID = "TextBarCode"
            TextBarCode.CssClass = "InputWhite"
            TextBarCode.Width = Web.UI.WebControls.Unit.Pixel(400)
            ' Changing the box posts confermato=aggiungiprelievo together with the entered
            ' barcode, and the returned window replaces the current one.
            TextBarCode.Attributes.Add("onchange", "DeActivateActionKeyList('windowprelievoperproduzioneconbarcode');" &
                                                   "DeActivateFunctionKeyList('toolwindowprelievoperproduzioneconbarcode');" &
                                                   "AjaxExecute('" & Url & "&confermato=aggiungiprelievo','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowprelievoperproduzioneconbarcode');")
            CellaTabella.Controls.Add(TextBarCode)
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            RigaTabella = New Web.UI.WebControls.TableRow
            CellaTabella = New Web.UI.WebControls.TableCell
            CellaTabella.ColumnSpan = 2
            CellaTabella.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right

            Dim ButtonAlert As New System.Web.UI.HtmlControls.HtmlInputButton
            ' The fixed ID gives this button the client id that an Enter-key binding of the form
            ' ClientID plus _ButtonConferma targets.
            ButtonAlert.ID = "ButtonConferma"
            ButtonAlert.Attributes.Add("class", "ButtonBlue")
            ' Confirm posts confermato=true; the URL also carries the barcode fragment, so
            ' whatever is in the box is sent along.
            ButtonAlert.Attributes.Add("onclick", "DeActivateActionKeyList('windowprelievoperproduzioneconbarcode');" &
                                                  "DeActivateFunctionKeyList('toolwindowprelievoperproduzioneconbarcode');" &
                                                  "AjaxExecute('" & Url & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowprelievoperproduzioneconbarcode');")
            If Language.ContainsKey("conferma") Then
                ButtonAlert.Value = Language.Item("conferma")
            Else
                ButtonAlert.Value = "conferma"
            End If
            CellaTabella.Controls.Add(ButtonAlert)
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the footer is not built; the error is logged and the caller receives
            ' Nothing.
            Return Nothing
        End Try
    End Function
#End Region


End Class
