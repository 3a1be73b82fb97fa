' Renders two parts of the production-order card: a table of the rilevazione serials recorded for
' the order, and the packaging (imballi) section with its toolbar and scrolling grid.
' StampaTabellaImballi opens one ODBC connection and passes it first to the toolbar builder and
' then to StampaTabellaImballi_Dati, which fills the grid body and closes that connection, so any
' work that needs the database has to run before the body is built. The header and the body each
' size their first column from the GESTIONEIMBALLI parameter and function flags, so the two tables
' line up only while they read the same flags. Each builder logs exceptions through
' Utility.LogRecord instead of raising them.
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniArticoli
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniRichieste
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ControlliGrafici
Imports TelnoVan
Imports Newtonsoft.Json

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region " DEFINIZIONE DELLE VARIABILI "

#End Region

    ''' <summary>
    ''' Adds one row per rilevazione serial of the current order: spacer, phase code and
    ''' description, start and end time, a status icon, the serial's error text, spacer. With an
    ''' empty CodiceSeriale the method opens and closes its own connection and takes the serial from
    ''' Request("codiceseriale"). With a serial supplied it uses DBData as given, so the caller must
    ''' pass it already open and stays responsible for closing it. The three dictionaries are ByRef
    ''' caches: a caller that renders several serials can pass the same instances so each phase,
    ''' phase registry entry and time record is loaded only once.
    ''' </summary>
    Private Sub StampaFigli(Optional ByRef DBData As System.Data.Odbc.OdbcConnection = Nothing, Optional CodiceSeriale As String = "", Optional ByRef Container As HtmlGenericControl = Nothing, Optional ByRef HashFasi As Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = Nothing, Optional ByRef HashRilevazioni As Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.RilevazioneOre) = Nothing, Optional ByRef HashAnagraficaFasi As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione) = Nothing)

        ' A connection created here becomes usable only on the empty-serial path below, where it
        ' receives the company connection string and is opened.
        If DBData Is Nothing Then DBData = New System.Data.Odbc.OdbcConnection

        Try
            Dim Button As HtmlInputButton = Nothing
            Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = Nothing
            Dim Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = Nothing
            Dim AnagraficaFase As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione = Nothing

            ' Missing caches get local dictionaries, which then live only for this call.
            If HashFasi Is Nothing Then HashFasi = New Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.FasediProduzione)
            If HashRilevazioni Is Nothing Then HashRilevazioni = New Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.RilevazioneOre)
            If HashAnagraficaFasi Is Nothing Then HashAnagraficaFasi = New Dictionary(Of String, PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione)

            ' Opening here pairs with the closes at the end of the Try and in Finally, which use
            ' the same empty-serial test, so a connection supplied together with a serial is never
            ' closed by this method.
            If (If(CodiceSeriale, "")).Trim = "" Then
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
            End If

            Dim Tabella As New Table
            Tabella.CssClass = "WhiteRow"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            ' An explicit serial wins over the query string; for example CodiceSeriale "" with
            ' codiceseriale=S1 in the request filters by S1.
            Dim Serialirilevazione = FunzioniOrdiniProduzione.RecuperaSerialiRilevazione(DBData, Ordine.Chiave, , , , If((If(CodiceSeriale, "")).Trim <> "", CodiceSeriale, Request("codiceseriale")))
            ' A Nothing result means the lookup failed. The thrown message carries the serial into
            ' the log, and no table is shown because the table is attached only after the loop.
            If Serialirilevazione Is Nothing Then Throw New Exception("er_RecuperaSerialiRilevazione_" & If((If(CodiceSeriale, "")).Trim <> "", CodiceSeriale, Request("codiceseriale")))

            For Each SerialeRil In Serialirilevazione

                ' A phase and its registry entry are loaded together only on a cache miss. The
                ' registry lookup after this block therefore assumes every phase already in
                ' HashFasi has its CodiceFase in HashAnagraficaFasi, which holds while both caches
                ' are filled only by this method.
                If HashFasi.ContainsKey(SerialeRil.ChiaveFase) Then
                    Fase = HashFasi.Item(SerialeRil.ChiaveFase)
                Else
                    Fase = FunzioniOrdiniProduzione.RecuperaFasediProduzione(DBData, SerialeRil.ChiaveFase)
                    ' A non-positive Chiave is how a phase that was not found comes back. Throwing
                    ' drops the whole table instead of rendering a row without a phase.
                    If Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & SerialeRil.ChiaveFase)
                    HashFasi.Add(SerialeRil.ChiaveFase, Fase)
                    If Not HashAnagraficaFasi.ContainsKey(Fase.CodiceFase) Then
                        AnagraficaFase = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(DBData, Fase.CodiceFase)
                        ' A blank Codice marks a registry entry that was not found.
                        If (If(AnagraficaFase.Codice, "")).Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & Fase.CodiceFase)
                        HashAnagraficaFasi.Add(Fase.CodiceFase, AnagraficaFase)
                    End If
                End If
                AnagraficaFase = HashAnagraficaFasi.Item(Fase.CodiceFase)

                If HashRilevazioni.ContainsKey(SerialeRil.ChiaveRilevazione) Then
                    Rilevazione = HashRilevazioni.Item(SerialeRil.ChiaveRilevazione)
                Else
                    Rilevazione = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DBData, SerialeRil.ChiaveRilevazione)
                    ' For time records the not-found test uses ChiaveOrdine rather than Chiave.
                    If Rilevazione.ChiaveOrdine <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre_" & SerialeRil.ChiaveRilevazione)
                    HashRilevazioni.Add(SerialeRil.ChiaveRilevazione, Rilevazione)
                End If

                Dim Riga As New TableRow

                Dim Cella As New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.Text = ""
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(20)
                Cella.Text = Fase.CodiceFase & " - " & AnagraficaFase.Descrizione
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(10)
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' Start and end use a fixed day/month/year pattern with 24-hour time.
                Cella.Text = Rilevazione.DataOraInizio.ToString("dd/MM/yyyy HH:mm")
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(10)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.Text = Rilevazione.DataOraFine.ToString("dd/MM/yyyy HH:mm")
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.HorizontalAlign = HorizontalAlign.Center
                ' NonDefinito and InCorso share the loading icon. A state not listed here leaves
                ' the cell empty, but the cell is still added so the row keeps seven cells. Each
                ' title falls back to its language key when no translation exists.
                Select Case SerialeRil.StatoRilevazione
                    Case PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.NonDefinito, PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.InCorso
                        Button = New HtmlInputButton
                        Button.Attributes.Add("class", "ButtonLoading")
                        If Language.ContainsKey("incorso") Then
                            Button.Attributes.Add("title", Language("incorso"))
                        Else
                            Button.Attributes.Add("title", "incorso")
                        End If
                        Cella.Controls.Add(Button)
                    Case PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Confermato
                        Button = New HtmlInputButton
                        Button.Attributes.Add("class", "ButtonTick")
                        If Language.ContainsKey("confermato") Then
                            Button.Attributes.Add("title", Language("confermato"))
                        Else
                            Button.Attributes.Add("title", "confermato")
                        End If
                        Cella.Controls.Add(Button)
                    Case PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Scartato
                        Button = New HtmlInputButton
                        Button.Attributes.Add("class", "ButtonClose")
                        If Language.ContainsKey("scartato") Then
                            Button.Attributes.Add("title", Language("scartato"))
                        Else
                            Button.Attributes.Add("title", "scartato")
                        End If
                        Cella.Controls.Add(Button)
                    Case PWKernel.FunzioniOrdiniProduzione.StatoSerialiRilevazione.Rilavorato
                        Button = New HtmlInputButton
                        Button.Attributes.Add("class", "ButtonOrangeTick")
                        If Language.ContainsKey("rilavorato") Then
                            Button.Attributes.Add("title", Language("rilavorato"))
                        Else
                            Button.Attributes.Add("title", "rilavorato")
                        End If
                        Cella.Controls.Add(Button)
                End Select
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Text = SerialeRil.Errore
                Riga.Cells.Add(Cella)

                Cella = New TableCell
                Cella.Width = Unit.Percentage(2)
                Cella.Text = ""
                Riga.Cells.Add(Cella)

                Tabella.Rows.Add(Riga)
            Next

            ' Without a Container the table is appended to this control's own Controls collection.
            If Container Is Nothing Then
                Me.Controls.Add(Tabella)
            Else
                Container.Controls.Add(Tabella)
            End If

            If (If(CodiceSeriale, "")).Trim = "" Then DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Also runs after an exception, so a connection this method opened is not left open.
            If (If(CodiceSeriale, "")).Trim = "" AndAlso DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

#Region "Tabella imballi associati "

    ''' <summary>
    ''' Builds the packaging section in display order: toolbar first, then a scroll table whose
    ''' header and body are produced separately. A Nothing list from RecuperaImballiOrdine stops the
    ''' method with a logged error before any control is added.
    ''' </summary>
    Private Sub StampaTabellaImballi()
        Dim DBData As New System.Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaImablliProd = FunzioniOrdiniProduzione.RecuperaImballiOrdine(DBData, Ordine.Chiave, "CODICEGRUPPOIMBALLI,CHIAVEIMBALLO,CHIAVE")
            If ListaImablliProd Is Nothing Then Throw New Exception("er_RecuperaImballiOrdine_" & Ordine.Chiave)

            ' Must run before the body: StampaTabellaImballi_Dati closes DBData when it finishes,
            ' and the toolbar still queries versamenti and requests.
            StampaTabellaImballi_ToolBar(DBData, ListaImablliProd)

            Dim ScrollTable As New ScrollTable(Login, Me.ClientID, "scrolltableimballi", 90, False, 0, True, True)
            Me.Controls.Add(ScrollTable)

            ' Header and body are separate tables. Their column widths, each summing to 100%, must
            ' stay matched for the columns to line up.
            ScrollTable.Header = StampaTabellaImballi_Header()
            ScrollTable.Body = StampaTabellaImballi_Dati(DBData, ListaImablliProd)
            ' Usually already closed by StampaTabellaImballi_Dati; closing a closed OdbcConnection
            ' has no effect.
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Adds the packaging toolbar. The edit buttons appear only in Modifica mode, on an order that
    ''' is not Annullato, with GESTIONEIMBALLI enabled as both parameter and function, and only
    ''' while the order has no versamenti. Separately, in Modifica mode with no packaging rows at
    ''' all, it may offer one button that realigns packaging from a linked sales request.
    ''' </summary>
    Private Sub StampaTabellaImballi_ToolBar(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ListaImablliProd As System.Collections.ArrayList)
        Try
            Dim ToolBar As New ControlliGrafici.ToolBar(Login, "toolschedaordine_imballi", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)
            Dim Titolo As String = ""

            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                If Ordine.StatoOrdine <> PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Annullato Then
                    ' Both flags must be present and parse as True. A value that is neither "True"
                    ' nor "False" makes Boolean.Parse throw, which is logged and leaves the
                    ' toolbar unadded.
                    If ListaParametri.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTIONEIMBALLI")) AndAlso ListaFunzioni.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaFunzioni("GESTIONEIMBALLI")) Then
                        Dim ListaVersamenti = FunzioniOrdiniProduzione.RecuperaVersamentiDaOrdine(DBData, Ordine.Chiave)
                        If ListaVersamenti Is Nothing Then Throw New Exception("er_RecuperaVersamentiDaOrdine_" & Ordine.Chiave)
                        ' Once any versamento exists, none of the four list-editing buttons is
                        ' offered.
                        If ListaVersamenti.Count = 0 Then
                            Titolo = If(Language.ContainsKey("inserisciimballo"), Language("inserisciimballo"), "inserisciimballo")
                            Dim Azione As String = "app=" & Request("app")
                            Azione &= "&page=2"
                            Azione &= "&azione=inserisciimballo"
                            GeneraUrl(Azione, True, True, True, True)
                            ' container2 is JavaScript-encoded because it sits inside a
                            ' single-quoted script literal.
                            ToolBar.AddButton("AjaxExecute('" & Azione & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonAdd", Titolo)
                            If Language.ContainsKey("selezionatutte") Then
                                Titolo = Language("selezionatutte")
                            Else
                                Titolo = "selezionatutte"
                            End If
                            ' The table ID and the "checkimballo" attribute name used here must
                            ' match those given to the grid and its checkboxes in
                            ' StampaTabellaImballi_Dati.
                            ToolBar.AddButton("CheckboxSelection(true,'" & Me.ClientID & "_TableImballi','checkimballo','EQU');", "ButtonCheck", Titolo)
                            If Language.ContainsKey("deselezionatutte") Then
                                Titolo = Language("deselezionatutte")
                            Else
                                Titolo = "deselezionatutte"
                            End If
                            ToolBar.AddButton("CheckboxSelection(false,'" & Me.ClientID & "_TableImballi','checkimballo','EQU');", "ButtonUncheck", Titolo)
                            Azione = "app=" & Request("app")
                            Azione &= "&page=2"
                            Azione &= "&azione=eliminaimballi"
                            ' The keys are not known on the server. The fragment closes the script
                            ' string literal, appends the checked keys encoded at click time, and
                            ' reopens the literal, so AjaxExecute receives one concatenated URL.
                            Azione &= "&chiaviimballi='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_TableImballi','checkimballo')) + '"
                            GeneraUrl(Azione, True, True, True, False)
                            If Language.ContainsKey("eliminaselezionati") Then
                                Titolo = Language("eliminaselezionati")
                            Else
                                Titolo = "eliminaselezionati"
                            End If
                            ToolBar.AddButton("AjaxExecute('" & Azione & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST')", "ButtonDelete", Titolo)
                        End If
                    End If
                End If
                ' With no packaging rows, the method scans the links between this production order
                ' and requests. It looks for a sales-order request whose sales row carries a
                ' packaging used as a production-lot component with a group code, and the first
                ' match adds the realign button.
                If ListaImablliProd.Count = 0 Then
                    Dim FunzioniRichieste As New PWKernel.FunzioniRichieste(Login)
                    Dim PulsanteAllineaAggiunto As Boolean = False

                    For Each RigaOrd As PWKernel.FunzioniRichieste.RichiestaRigaOrdineLegame In FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBData, 0, Ordine.Chiave, TelnoVan.TelnoVan.TipoOrdine.Produzione)
                        ' The inner Exit For leaves only the packaging loop. This flag stops the
                        ' outer loop, so the button is added at most once.
                        If PulsanteAllineaAggiunto Then Exit For
                        If RigaOrd.ChiaveRichiesta > 0 Then
                            Dim DatiRichiesta = FunzioniRichieste.RecuperaRichiesta(DBData, RigaOrd.ChiaveRichiesta)
                            ' A missing request or sales row throws, which discards the whole
                            ' toolbar and not only the realign button.
                            If DatiRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
                            If DatiRichiesta.TipoRichiesta = PWKernel.FunzioniRichieste.TipoRichiesta.OrdineVendita Then
                                Dim DatiRigaOrd = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, DatiRichiesta.ChiaveRigaOrdine)
                                If DatiRigaOrd.Chiave <= 0 Then Throw New Exception("er_RigaOrdineClie")
                                Dim Imballi = FunzioniOrdiniVendita.RecuperaImballiRigaOrdine(DBData, DatiRigaOrd.Chiave)
                                If Imballi.Count > 0 Then
                                    For Each Imb As PWKernel.FunzioniOrdiniVendita.ImballoRigaOrdine In Imballi
                                        If Imb.ModalitaUtilizzo = PWKernel.FunzioniProdotti.ModalitaUtilizzoImballo.ComponentediLottoOrdineProduzione Then
                                            If (If(Imb.CodiceGruppoImballi, "")).Trim <> "" Then
                                                Titolo = If(Language.ContainsKey("allineaimballiconrichiestavendita"), Language("allineaimballiconrichiestavendita"), "allineaimballiconrichiestavendita")
                                                Dim Azione As String = "app=" & Request("app")
                                                Azione &= "&page=2"
                                                Azione &= "&azione=ricalcolaimballidarichiestavendita"
                                                GeneraUrl(Azione, True, True, True, True)
                                                ToolBar.AddButton("AjaxExecute('" & Azione & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonRefresh", Titolo)
                                                PulsanteAllineaAggiunto = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                Else
                End If
            End If

            ' Added only after all buttons, so an exception anywhere above leaves the section
            ' without a toolbar.
            Me.Controls.Add(ToolBar)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the header table for the packaging grid, or Nothing after a logged exception. Widths
    ''' sum to 100% in both layouts: 58+6+8+6+6+10+2+2+2 with GESTIONEIMBALLI on, where the extra 2%
    ''' heads the checkbox column, and 60+6+8+6+6+10+2+2 without. Some header cells cover two body
    ''' cells by width: "quantita" at 8% spans the 2% unit and 6% quantity cells, "lineaappr" at 10%
    ''' spans the 2% line type and 8% line cells, and the first 58% spans the 2% spacer and 56%
    ''' component cell.
    ''' </summary>
    Private Function StampaTabellaImballi_Header()
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 0
            Tabella.CellSpacing = 0

            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"

            Dim Cella As New TableHeaderCell
            Cella.Width = Unit.Percentage(If(ListaParametri.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTIONEIMBALLI")) AndAlso ListaFunzioni.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaFunzioni("GESTIONEIMBALLI")), 58, 60))
            If Language.ContainsKey("contenitorecomponente") Then
                Cella.Text = Language("contenitorecomponente")
            Else
                Cella.Text = "contenitorecomponente"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(6)
            Cella.Text = "Cap."
            If Language.ContainsKey("capacita") Then
                Cella.ToolTip = Language("capacita")
            Else
                Cella.ToolTip = "capacita"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(8)
            If Language.ContainsKey("quantita") Then
                Cella.Text = Language("quantita")
            Else
                Cella.Text = "quantita"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(6)
            If Language.ContainsKey("qtautil") Then
                Cella.Text = Language("qtautil")
            Else
                Cella.Text = "qtautil"
            End If
            If Language.ContainsKey("quantitautilizzata") Then
                Cella.ToolTip = Language("quantitautilizzata")
            Else
                Cella.ToolTip = "quantitautilizzata"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(6)
            If Language.ContainsKey("mancanti") Then
                Cella.Text = Language("mancanti")
            Else
                Cella.Text = "mancanti"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("lineaappr") Then
                Cella.Text = Language("lineaappr")
            Else
                Cella.Text = "lineaappr"
            End If
            If Language.ContainsKey("lineaapprovvigionamento") Then
                Cella.ToolTip = Language("lineaapprovvigionamento")
            Else
                Cella.ToolTip = "lineaapprovvigionamento"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = "S."
            If Language.ContainsKey("saldato") Then
                Cella.Attributes.Add("title", Language("saldato"))
            Else
                Cella.Attributes.Add("title", "saldato")
            End If
            Riga.Cells.Add(Cella)

            If ListaParametri.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaParametri("GESTIONEIMBALLI")) AndAlso ListaFunzioni.ContainsKey("GESTIONEIMBALLI") AndAlso Boolean.Parse(ListaFunzioni("GESTIONEIMBALLI")) Then
                Cella = New TableHeaderCell
                Cella.Width = Unit.Percentage(2)
                Cella.Text = ""
                Riga.Cells.Add(Cella)
            End If

            Cella = New TableHeaderCell
            Cella.Width = Unit.Percentage(2)
            Cella.Text = ""
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
