' Builds the production deposit windows of the order-operations user control and checks entered
' deposit quantities before they are posted. ControllaDatiVersamenti reads the hour recording
' named in the request and tests the deposited, recovered and unrecovered quantities against its
' totals. Unless the MODALITAELCO parameter is true, it also tests them against stock in the
' phase's picking warehouse and against what earlier phases deposited. It returns an empty string
' or a message/action key for the caller to act on. The window builders compose tables, localized
' texts and AjaxExecute handlers whose query strings echo the current request's parameters;
' failures are logged and the window is left partly or wholly unbuilt.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web

Imports TelnoVan.TelnoVan
Imports ControlliGrafici.KeyboardManager
Imports System.Data
Imports System.Data.Odbc
Imports System.Drawing

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Versa Quantita"

    ''' <summary>
    ''' Adds a full-width header table of three cells to the window: the user's icon, the localized
    ''' explanation text and an empty BlueCell. On any exception the error is logged and nothing is
    ''' added.
    ''' </summary>
    Private Sub GeneraWindowVersamenti_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As TableRow
            Dim Cell As TableCell

            Row = New TableRow

            Cell = New TableCell
            Cell.Width = Unit.Pixel(60)
            Dim IconDiv As New HtmlGenericControl("DIV")
            ' The login icon class is appended after "IconDiv", so the div carries both classes.
            IconDiv.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cell.Controls.Add(IconDiv)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            ' When the translation is missing, the raw key is shown instead, so the window still
            ' renders.
            If Language.ContainsKey("spiegazioneversamentiproduzione") Then
                Cell.Text = Language.Item("spiegazioneversamentiproduzione")
            Else
                Cell.Text = "spiegazioneversamentiproduzione"
            End If
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.CssClass = "BlueCell"
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when every check passes, otherwise a key: "at_..." for quantity or stock
    ''' problems, "azione_chiediscarti" when the user must split scraps, or
    ''' "er_ControllaDatiModificaFase" on any exception. It opens its own connection; the Finally
    ''' block closes it on every path, including early returns.
    ''' </summary>
    Private Function ControllaDatiVersamenti() As String
        Dim DB As New OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            ' CInt throws on a missing or non-numeric key, which ends in the generic error key.
            Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DB, CInt(Request.Item("chiaverilevazione")))
            ' A key of zero or less means the recording was not found.
            If RilevazioneOre.Chiave <= 0 Then Throw New Exception("er_ RecuperaRilevazioneOre")

            Dim QuantitaVersata As Decimal = 0
            ' A missing or blank field counts as 0. A comma is turned into a dot before parsing
            ' with FormatoDecimali; text that still fails to parse throws and yields the error
            ' key. The same rule applies to the two fields below.
            If If(Request.Item("quantitaversata"), "").Trim <> "" Then QuantitaVersata = Decimal.Parse(Request.Item("quantitaversata").Replace(",", "."), FormatoDecimali)

            Dim QuantitaRecuperata As Decimal = 0
            If If(Request.Item("quantitarecuperata"), "").Trim <> "" Then QuantitaRecuperata = Decimal.Parse(Request.Item("quantitarecuperata").Replace(",", "."), FormatoDecimali)

            Dim QuantitaNonRecuperata As Decimal = 0
            If If(Request.Item("quantitanonrecuperata"), "").Trim <> "" Then QuantitaNonRecuperata = Decimal.Parse(Request.Item("quantitanonrecuperata").Replace(",", "."), FormatoDecimali)

            'controllo quantita versata
            If QuantitaVersata = 0 AndAlso QuantitaRecuperata = 0 AndAlso QuantitaNonRecuperata = 0 Then Return "at_quantitaversata"

            ' Good and recovered pieces together form the quantity that must come from stock and
            ' from the previous phase; unrecovered pieces are left out of it.
            Dim TotaleQuantita As Decimal = QuantitaVersata + QuantitaRecuperata
            ' Good pieces cannot exceed recorded pieces minus defects: with Quantita 100 and
            ' TotaleDifettosita 10, at most 90 can be deposited.
            If RilevazioneOre.Quantita - RilevazioneOre.TotaleDifettosita < QuantitaVersata Then Return "at_quantitaversata"
            ' Everything booked so far plus everything entered now cannot exceed Quantita. For
            ' example, with 60 already deposited, 5 already unrecovered and 30 good plus 10
            ' unrecovered entered, the total is 60+5+30+10=105, which is over 100 and is rejected.
            If RilevazioneOre.Quantita < RilevazioneOre.QuantitaVersata + TotaleQuantita + RilevazioneOre.TotaleNonRecuperati + QuantitaNonRecuperata Then Return "at_quantitaversata"

            ' The residual left after earlier deposits and unrecovered pieces must cover the new
            ' good plus recovered pieces; this case has its own key.
            If RilevazioneOre.Quantita - RilevazioneOre.QuantitaVersata - RilevazioneOre.TotaleNonRecuperati < TotaleQuantita Then Return "at_quantitaversata_b"

            ' New recovered plus unrecovered pieces cannot exceed the defects not yet classified.
            ' With 10 defects, 3 unrecovered and 2 recovered, 5 remain, so entering 4 plus 2 is
            ' rejected.
            If ((RilevazioneOre.TotaleDifettosita - (RilevazioneOre.TotaleNonRecuperati + RilevazioneOre.QtaRecuperata)) < (QuantitaNonRecuperata + QuantitaRecuperata)) Then Return "at_quantitaversata"

            ' Stock and previous-phase checks are skipped only when MODALITAELCO exists and parses
            ' as True. A value that is not a Boolean makes Boolean.Parse throw, which gives the
            ' error key.
            If Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Boolean.Parse(ListaParametri.Item("MODALITAELCO")) = False Then
                'Controllo prelievo
                Dim FasediProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DB, RilevazioneOre.ChiaveFase)
                If FasediProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")
                Dim PrimaFase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaPrimaFasediProdSoggettaARilevazioni(DB, RilevazioneOre.ChiaveOrdine)
                If PrimaFase.Chiave <= 0 Then Throw New Exception("er_RecuperaPrimaFasediProdSoggettaARilevazioni")
                ' The first phase subject to recordings has no predecessor, so only later phases
                ' get these checks.
                If FasediProduzione.Chiave <> PrimaFase.Chiave Then
                    ' Stock is checked only when the phase names a picking warehouse.
                    If If(FasediProduzione.MagazzinoPrelievo, "").Trim <> "" Then
                        ' For traced products, the check uses stock of the lot whose internal lot
                        ' equals the order number. Other products are checked against plain
                        ' product stock in that warehouse.
                        If FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DB, FasediProduzione.CodiceProdotto).Tracciabilita = True Then
                            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DB, FasediProduzione.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Sconosciuta)
                            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                            Dim FunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Login)
                            Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoInterno(DB, OrdineProduzione.NumeroOrdine, FasediProduzione.CodiceProdotto)
                            If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLottoDaLottoInterno")
                            Dim GiacenzaLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DB, TestataLotto.Chiave, FasediProduzione.MagazzinoPrelievo)
                            ' A missing lot stock record is treated the same as insufficient
                            ' stock.
                            If GiacenzaLotto.Chiave <= 0 Then
                                Return "at_giacenzamagazzinoprelievo"
                            Else
                                If GiacenzaLotto.QuantitaDisponibile < TotaleQuantita Then
                                    Return "at_giacenzamagazzinoprelievo"
                                End If
                            End If
                        Else
                            Dim GiacenzaProdotto As PWKernel.FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(DB, FasediProduzione.MagazzinoPrelievo, FasediProduzione.CodiceProdotto, Nothing, Nothing, Nothing, False)
                            ' An empty Prodotto in the result means the warehouse holds no stock
                            ' row for the product.
                            If If(GiacenzaProdotto.Prodotto, "").Trim = "" Then
                                Return "at_giacenzamagazzinoprelievo"
                            Else
                                If GiacenzaProdotto.Quantita < TotaleQuantita Then
                                    Return "at_giacenzamagazzinoprelievo"
                                End If
                            End If
                        End If
                    End If

                    'recupera fasi precedenti 

                    Dim SequenzaPrecedente As Integer = 0
                    Dim QuantitaVersataPrecedente As Decimal = 0
                    Dim QuantitaVersataCorrente As Decimal = 0
                    ' The Exit For below relies on the phases arriving in ascending Sequenza
                    ' order.
                    Dim FasiProduzione As List(Of PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(DB, FasediProduzione.ChiaveOrdine)
                    For Each Fasediprod As PWKernel.FunzioniOrdiniProduzione.FasediProduzione In FasiProduzione
                        'controllo quantita versate fasi precedenti
                        If Fasediprod.Sequenza > FasediProduzione.Sequenza Then Exit For
                        ' Only phases subject to recordings or having a deposit warehouse count.
                        ' The accumulator restarts whenever the sequence changes, so it ends with
                        ' the sum for the last qualifying earlier sequence, and parallel phases
                        ' sharing a sequence are added together. Example: sequence 10 deposited
                        ' 50, then two sequence-20 phases deposited 30 and 25; for a current
                        ' sequence 30 the result is 55.
                        If (Fasediprod.SoggettaRilevazione OrElse If(Fasediprod.MagazzinoVersamento, "").Trim <> "") AndAlso Fasediprod.Sequenza < FasediProduzione.Sequenza Then
                            If SequenzaPrecedente <> Fasediprod.Sequenza Then
                                SequenzaPrecedente = Fasediprod.Sequenza
                                QuantitaVersataPrecedente = Fasediprod.QuantitaVersata
                            Else
                                QuantitaVersataPrecedente += Fasediprod.QuantitaVersata
                            End If
                            'controllo quantita versate fase corrente
                        ElseIf (Fasediprod.SoggettaRilevazione OrElse If(Fasediprod.MagazzinoVersamento, "").Trim <> "") AndAlso Fasediprod.Sequenza = FasediProduzione.Sequenza Then

                            ' Every qualifying phase at the current sequence is summed, including
                            ' the current phase itself.
                            QuantitaVersataCorrente += Fasediprod.QuantitaVersata

                        End If

                    Next

                    ' A predecessor with no deposit blocks the entry. Otherwise its total must
                    ' cover what this sequence already holds plus the new pieces: 55 available, 40
                    ' already deposited and 20 entered gives 60, which is rejected.
                    If QuantitaVersataPrecedente <= 0 Then
                        Return "at_quantitaversataprecedente"
                    Else
                        If QuantitaVersataPrecedente < (QuantitaVersataCorrente + TotaleQuantita) Then
                            Return "at_quantitaversataprecedente"
                        End If
                    End If

                End If
            End If

            ' The scrap split only matters when recovered or unrecovered pieces are entered.
            If (QuantitaRecuperata + QuantitaNonRecuperata) > 0 Then
                Dim Difettosita As ArrayList = FunzioniOrdiniProduzione.RecuperaDifettositaRilevazione(DB, RilevazioneOre.Chiave)
                ' With more than one defect type on the recording, the user is asked to assign
                ' scraps in two cases: when both kinds are entered, or when the entered amount
                ' leaves unclassified defects. For example, 8 defects remain and only 5 are
                ' entered.
                If Difettosita.Count > 1 Then
                    If QuantitaRecuperata > 0 AndAlso QuantitaNonRecuperata > 0 Then
                        Return "azione_chiediscarti"
                    Else
                        If (RilevazioneOre.TotaleDifettosita - RilevazioneOre.QtaRecuperata - RilevazioneOre.TotaleNonRecuperati > (QuantitaNonRecuperata + QuantitaRecuperata)) Then
                            Return "azione_chiediscarti"
                        End If
                    End If
                End If
            End If

            ' Closed here on success; the Finally block covers returns and exceptions.
            DB.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Every failure, including the specific "er_" messages thrown above, collapses into
            ' this single key; the detail goes only to the log.
            Return "er_ControllaDatiModificaFase"
        Finally
            If DB.State <> ConnectionState.Closed Then
                DB.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a yes/no window whose Yes button re-posts the current action into container2 with the
    ''' same parameters plus confirmato=true and forzaversafaseprec=true.
    ''' </summary>
    Private Sub GeneraWindowForzaVersaQtaFasePrecedente()
        Try
            Dim QuestionWindow As New WebWindow.QuestionWindow(Login, "windowforzaversaqtafaseprecedente")

            QuestionWindow.Width = 400
            QuestionWindow.Height = 180

            If Language.ContainsKey("forzaversaqtafaseprecedente") Then
                QuestionWindow.Title = Language.Item("forzaversaqtafaseprecedente")
            Else
                QuestionWindow.Title = "forzaversaqtafaseprecedente"
            End If

            If Language.ContainsKey("domandaforzaversaqtafaseprecedente") Then
                ' The text is appended with +=, so any message the window already holds is kept.
                QuestionWindow.Message += Language.Item("domandaforzaversaqtafaseprecedente")
            Else
                QuestionWindow.Message += "domandaforzaversaqtafaseprecedente"
            End If

            Dim Url As String

            ' Request values are concatenated without URL encoding, so the re-posted request
            ' carries them exactly as received.
            Url = "app=" & Request.Item("app")
            Url &= "&page=" & Request.Item("page")
            Url &= "&azione=" & Request.Item("azione")
            Url &= "&chiaveordine=" & Request.Item("chiaveordine")
            Url &= "&chiaverilevazione=" & Request.Item("chiaverilevazione")
            Url &= "&chiavefase=" & Request.Item("chiavefase")
            Url &= "&quantita=" & Request.Item("quantita")
            Url &= "&quantitaversata=" & Request.Item("quantitaversata")
            Url &= "&quantitarecuperata=" & Request.Item("quantitarecuperata")
            Url &= "&quantitanonrecuperata=" & Request.Item("quantitanonrecuperata")
            Url &= "&confermato=true"

            GeneraUrl(Url, True, True, True)

            ' The query goes as it is into the quoted literal, where its GeneraUrl fragments run.
            QuestionWindow.ActionOnYes = "AjaxExecute('" & Url & "&forzaversafaseprec=true','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"

            ' The window is added to the control only if every previous step succeeded; otherwise
            ' the exception is logged and nothing is shown.
            Me.Controls.Add(QuestionWindow)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Quantita Aggiuntiva"

#Region "Generazione Tabella"

    ''' <summary>
    ''' Opens the additional-quantity window with keyboard managers scoped to "windowqtaagg".
    ''' Closing the window deactivates both key lists and reloads the order table
    ''' (azione=caricatabella) into container1. Two empty DIVs, Container4 and Container5, are added
    ''' after the window.
    ''' </summary>
    Private Sub GeneraWindowQuantitaAggiuntive()
        Try
            Dim ActionWindow As New WebWindow.WebWindow(Login, "windowqtaagg", True, Request.Item("container2"))
            If Language.ContainsKey("versamentiproduzione") Then
                ActionWindow.Title = Language.Item("versamentiproduzione")
            Else
                ActionWindow.Title = "versamentiproduzione"
            End If
            ActionWindow.Width = 750
            ActionWindow.Height = 525
            ' The table is built before the close handler is set; a failure inside it is logged
            ' there and does not stop the window from opening.
            GeneraWindowQuantitaAggiuntive_Tabella(ActionWindow)
            ' The key lists are deactivated first; the reload call is appended to this handler
            ' further down.
            ActionWindow.OnCloseWindow = "DeActivateActionKeyList('windowqtaagg');DeActivateFunctionKeyList('windowqtaagg');"

            Dim Url As String

            Url = "app=" & Request.Item("app")
            ' The page is fixed to 6 instead of copying the request's page.
            Url += "&page=6"
            Url += "&azione=caricatabella"
            Url &= "&chiaveordine=" & Request.Item("chiaveordine")

            GeneraUrl(Url, True, True, False)

            ' The query goes as it is into the quoted literal, where its GeneraUrl fragments run.
            ActionWindow.OnCloseWindow += "AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST');"
            Me.Controls.Add(ActionWindow)

            Dim ActionKeys As KeyboardButtonsListAction = Nothing
            ' Enter is bound to the confirm button, whose client ID is derived from this control's
            ' ClientID.
            ActionKeys.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ActionKeyboard As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, ActionKeys, "windowqtaagg")
            Me.Controls.Add(ActionKeyboard)

            ' The function-key manager gets no key list and uses the separate "toolwindowqtaagg"
            ' scope.
            Dim FunzioniKeyboard As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, CType(Nothing, KeyboardButtonsListFunction), "toolwindowqtaagg")
            Me.Controls.Add(FunzioniKeyboard)

            Dim ContainerHtml As HtmlGenericControl

            ContainerHtml = New HtmlGenericControl("DIV")
            ContainerHtml.ID = "Container4"
            Me.Controls.Add(ContainerHtml)

            ContainerHtml = New HtmlGenericControl("DIV")
            ContainerHtml.ID = "Container5"
            Me.Controls.Add(ContainerHtml)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the window with a scrolling table built from the order's bills of material. The
    ''' recording, its order row and the order's production warehouse must all exist, otherwise an
    ''' exception is logged and the window keeps only what was added before the failure. The
    ''' connection is opened and closed here and lent to the row builder.
    ''' </summary>
    Private Sub GeneraWindowQuantitaAggiuntive_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DB As New OdbcConnection

        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()

            ' These empty dictionaries are created once and handed to the row builder, so the same
            ' instances serve every row.
            Dim DatiAggiornamento As New Dictionary(Of String, PWKernel.FunzioniProdotti.ParametriControlloQualita)
            Dim Testate As New Dictionary(Of Integer, PWKernel.FunzioniControlloQualita.TestataLotto)
            Dim Magazzini As New Dictionary(Of String, PWKernel.FunzioniMagazzino.Magazzino)

            ' Request(...) is the default indexer, the same as Request.Item elsewhere in this
            ' class.
            Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DB, CInt(Request("chiaverilevazione")))
            If RilevazioneOre.Chiave <= 0 Then Throw New Exception("er_ RecuperaRilevazioneOre")

            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DB, RilevazioneOre.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Sconosciuta)
            If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            Dim MagazzinoProduzione As PWKernel.FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DB, OrdineProduzione.Magazzino)

            ' An empty warehouse code means the lookup failed; the message includes the requested
            ' code.
            If If(MagazzinoProduzione.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & OrdineProduzione.Magazzino)

            Dim MagazzinoTransitoProduzione As String = ""
            ' Appending "" turns a Nothing value into an empty string. The transit warehouse stays
            ' "" when the parameter is absent or blank.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali.Item("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then MagazzinoTransitoProduzione = Login.ParametriAziendali.Item("MAGAZZINOTRANSITOPRODUZIONE")

            ' The header goes in before the bills are read, so a later failure leaves a window
            ' with only its header.
            GeneraWindowQuantitaAggiuntive_Tabella_Intestazione(Window)

            Dim Distinte As ArrayList = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(DB, OrdineProduzione.Chiave, "")
            ' Only Nothing counts as a failure; an empty list still produces an empty table body.
            If Distinte Is Nothing Then Throw New Exception("er_RecuperaDistinteOrdine_" & OrdineProduzione.Chiave)

            ' Base query repeating the current action and entered quantities; the row builder and
            ' the footer receive it to build their links.
            Dim Ancora As String = "app=" & Request.Item("app")
            Ancora &= "&page=" & Request.Item("page")
            Ancora &= "&azione=" & Request.Item("azione")
            Ancora &= "&chiaveordine=" & Request.Item("chiaveordine")
            Ancora &= "&chiaverilevazione=" & Request.Item("chiaverilevazione")
            Ancora &= "&quantitaversata=" & Request.Item("quantitaversata")
            Ancora &= "&quantitarecuperata=" & Request.Item("quantitarecuperata")
            Ancora &= "&quantitanonrecuperata=" & Request.Item("quantitanonrecuperata")

            GeneraUrl(Ancora, True, True, False)

            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrolldifettosita", 400, True, 0, True, True)
            ' Header, body and footer each come from a sibling method; the body needs the open
            ' connection, so it must be built before DB.Close below.
            ScrollTable.Header = GeneraWindowQuantitaAggiuntive_Tabella_Header()
            ScrollTable.Body = GeneraWindowQuantitaAggiuntive_Tabella_Dati(DB, Distinte, MagazzinoProduzione, MagazzinoTransitoProduzione, DatiAggiornamento, Testate, Magazzini, Ancora)
            ScrollTable.Footer = GeneraWindowQuantitaAggiuntive_Tabella_Footer(Ancora)
            Window.Controls.Add(ScrollTable)

            DB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Sub

#End Region


#End Region

End Class
