' Builds the pop-up windows used to put a press-mold-compound combination on a production order,
' and writes that combination into the database. The two insert routines share one ODBC connection
' and one transaction. Each reads a source combination, inserts it on the order named by the
' request, then copies its notes and parameters, and creates pending maintenance checks for the
' mold. Any failure in this chain rolls back every insert. The header builders add tables of
' localized labels to a WebWindow, using the raw key when Language lacks it, and take an already
' open connection for description lookups. InserisciPressaCombinazione updates the press on the
' order's stamping phase and then rebuilds the new-combination window.
#Region " Imports "

Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Data.Odbc
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan

Imports System.Web.UI


#End Region

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region " Combinazioni Ordine "


    ''' <summary>
    ''' Builds the header table of the new-combination window: an icon cell on the left, then one
    ''' row each for the explanation, product, compound and press. DBData must already be open,
    ''' because it is used for the description lookups. Exceptions are logged and not rethrown, so
    ''' the caller continues without a header.
    ''' </summary>
    Private Sub GeneraWindowNuovaCombinazione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection, ByRef Prodotto As String, ByRef Mescola As String, ByRef Pressa As String)

        Try

            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(100)
            ' RowSpan 4 matches the four rows of this table (explanation, product, compound,
            ' press), so the icon runs down the full height.
            Cella.RowSpan = 4
            Dim Immagine As New HtmlControls.HtmlGenericControl("DIV")
            Immagine.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(Immagine)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"

            ' When Language has no entry for the key, the key text itself is shown as the label.
            If Language.ContainsKey("spiegazionenuovacombinazione") Then
                Cella.Text = Language.Item("spiegazionenuovacombinazione")
            Else
                Cella.Text = "spiegazionenuovacombinazione"
            End If

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("prodotto") Then
                Cella.Text = Language.Item("prodotto")
            Else
                Cella.Text = "prodotto"
            End If

            ' The product row always shows code and description, even when Prodotto is blank. Both
            ' parts are HtmlEncoded because TableCell.Text is rendered as raw HTML.
            Cella.Text = Cella.Text & " : " & Server.HtmlEncode(Prodotto) & " - " & Server.HtmlEncode(Utility.GetCodeValue(DBData, "an_prod", Prodotto, "CODICE", "DESCRIZIONE"))

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("mescola") Then
                Cella.Text = Language.Item("mescola")
            Else
                Cella.Text = "mescola"
            End If
            ' Concatenating with "" turns Nothing into an empty string, so Trim cannot fail. A
            ' blank compound leaves only the label in the row.
            If (Mescola & "").Trim <> "" Then
                ' The compound description is looked up in an_prod, the same table used for the
                ' product.
                Cella.Text = Cella.Text & " : " & Server.HtmlEncode(Mescola) & " - " & Server.HtmlEncode(Utility.GetCodeValue(DBData, "an_prod", Mescola, "CODICE", "DESCRIZIONE"))
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("pressa") Then
                Cella.Text = Language.Item("pressa")
            Else
                Cella.Text = "pressa"
            End If
            If (Pressa & "").Trim <> "" Then
                ' The press description comes from an_prz_impianti rather than an_prod.
                Cella.Text = Cella.Text & " : " & Server.HtmlEncode(Pressa) & " - " & Server.HtmlEncode(Utility.GetCodeValue(DBData, "an_prz_impianti", Pressa, "CODICE", "DESCRIZIONE"))
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            ' The table is attached only after every row is built, so an exception earlier leaves
            ' the window without any partial header.
            Window.Controls.Add(Tabella)

        Catch ex As Exception
            ' Errors are logged under the current user and swallowed.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Viene inserita la combinazione pressa-stampo-mescola che è stata selezionata sull'ordine produzione
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InserisciCombinazionePresseStampiMescoleSuOrdine()

        ' Every read and insert below runs on this one connection inside one transaction, so the
        ' order row, notes, parameters and maintenance checks are committed or rolled back
        ' together.
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Transazione = DBAzienda.BeginTransaction

            ' The source combination is found by the request value "chiavecombinazione". A Chiave
            ' of zero or less is treated as not found and aborts the whole operation.
            Dim CombinazionePresseStampiMescole As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole(DBAzienda, Transazione, Request("chiavecombinazione"))
            If CombinazionePresseStampiMescole.Chiave <= 0 Then Throw New Exception("er_CombinazioneOrigine")

            Dim FunzioniAttrezzature As New PWKernel.FunzioniAttrezzature(Login)
            ' The combination's mold (Stampo) is loaded as an equipment record. Its product code
            ' later selects the maintenance plans.
            Dim Attrezzatura As PWKernel.FunzioniAttrezzature.Attrezzatura = FunzioniAttrezzature.RecuperaAttrezzatura(DBAzienda, Transazione, CombinazionePresseStampiMescole.Stampo)

            ' A blank equipment product code only adds a warning window. Processing continues, and
            ' the plan lookup below then runs with that blank code.
            If (Attrezzatura.CodiceProdotto & "").Trim = "" Then
                Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_attrezzaturanonimpostata", Request, "", "", "", "", "", ""))
            End If

            ' Boolean.Parse throws if any of risposta1..3 is missing or is not "True"/"False". The
            ' catch block then rolls back before anything is committed. The new on-order key must
            ' be positive, or the operation aborts.
            Dim NewChiave As Integer = FunzioniOrdiniProduzione.InserisciCombinazionePresseStampiMescoleSuOrdine(DBAzienda, Transazione, Request("chiaveordine"), _
                                                        CombinazionePresseStampiMescole.Pressa, CombinazionePresseStampiMescole.Stampo, CombinazionePresseStampiMescole.Mescola, CombinazionePresseStampiMescole.Prodotto, _
                                                        Request("chiavedettaglio"), Boolean.Parse(Request("risposta1")), Boolean.Parse(Request("risposta2")), Boolean.Parse(Request("risposta3")), _
                                                        CombinazionePresseStampiMescole.AttivaSegnalazione, CombinazionePresseStampiMescole.NumeroEsitiNegativi)
            If NewChiave <= 0 Then Throw New Exception("er_NewChiaveCombinazioneSuOrdine")

            ' Each note of the source combination is copied to the new on-order row. Its creation
            ' and modification user and date fields are carried over unchanged. One failed insert
            ' rolls back everything.
            Dim Note As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteCombinazionePresseStampiMescole(DBAzienda, Transazione, CInt(CombinazionePresseStampiMescole.Chiave), 0)
            For Each NotaCorrente As PWKernel.FunzioniCommenti.Nota In Note
                Dim Result As Integer = FunzioniOrdiniProduzione.InserisciNotaCombinazionePresseStampiMescoleSuOrdine(DBAzienda, Transazione, NewChiave, _
                                                              NotaCorrente.Nota, NotaCorrente.CampiCodice("UTENTECREAZIONE"), NotaCorrente.CampiCodice("DATACREAZIONE"), NotaCorrente.CampiCodice("UTENTEMODIFICA"), NotaCorrente.CampiCodice("DATAMODIFICA"))
                If Result <= 0 Then Throw New Exception("er_InserisciNotaCombinazionePresseStampiMescoleSuOrdine")
            Next

            ' Parameters are copied with their text value, both numeric values and their tolerance
            ' type and value. A False result aborts the transaction.
            Dim Parametri As List(Of PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro) = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescole_Parametri_DaChiaveCombinazione(DBAzienda, Transazione, CombinazionePresseStampiMescole.Chiave)
            For Each Parametro As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro In Parametri
                If Not FunzioniOrdiniProduzione.InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri(DBAzienda, Transazione, NewChiave, Parametro.Parametro, Parametro.ValoreTestuale, Parametro.ValoreNumerico1, Parametro.ValoreNumerico2, Parametro.TipoTolleranza, Parametro.Tolleranza) Then
                    Throw New Exception("er_InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri")
                End If
            Next

            ' Of the mold's maintenance plans, only those whose cycle type is
            ' Cambio_Combinazione_Pressa_Stampo produce a pending check. Other plans are skipped.
            Dim PianiContrManutenAttrezzatura As ArrayList = FunzioniAttrezzature.RecuperaListaPianiContrManutenAttrezzatura(DBAzienda, Transazione, Attrezzatura.CodiceProdotto)
            For Each PianoContrManutenAttrezzatura As PWKernel.FunzioniAttrezzature.PianoContrManutenAttrezzatura In PianiContrManutenAttrezzatura

                If PianoContrManutenAttrezzatura.TipoCicloControllo = PWKernel.FunzioniAttrezzature.TipoCicloContrManutenAttrezzatura.Cambio_Combinazione_Pressa_Stampo Then

                    Dim BloccaUtil As Boolean = False
                    ' The usage-block flag is True only when the plan's setting is exactly Si. Any
                    ' other value leaves it False.
                    If PianoContrManutenAttrezzatura.ImpostaBloccoUtil = PWKernel.FunzioniAttrezzature.ImpostaBloccoUtilizzoAttrezzatura.Si Then
                        BloccaUtil = True
                    End If

                    ' Today's date is passed as an eight-digit integer made of year, month and day
                    ' digits, from the yyyyMMdd format. This variant passes False and 0 as the
                    ' last two arguments, where the from-order variant passes True and the order
                    ' key.
                    Dim NewChiaveContrManutenDaEffettuare As Integer = FunzioniAttrezzature.InserisciContrManutenDaEffettuare(DBAzienda, Transazione, PianoContrManutenAttrezzatura.Chiave, PianoContrManutenAttrezzatura.CodiceProdotto, _
                                                    PianoContrManutenAttrezzatura.TipoControllo, PianoContrManutenAttrezzatura.Descrizione, CInt(Date.Now.ToString("yyyyMMdd")), "", PianoContrManutenAttrezzatura.ImpostaStatoAttrezzo, BloccaUtil, False, 0)
                    If NewChiaveContrManutenDaEffettuare <= 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")

                End If

            Next

            ' Commit happens only after every insert above succeeded. Navigation to the order page
            ' follows only on success; on failure the user stays on the current page and the error
            ' is logged.
            Transazione.Commit()
            DBAzienda.Close()

            VaiSchedaOrdine("")

        Catch ex As Exception
            ' Transazione is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Runs on both paths, so the connection is closed even when an exception skipped the
            ' explicit Close.
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Viene inserita la combinazione pressa-stampo-mescola che è stata selezionata sull'ordine produzione nel pregresso
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InserisciCombinazionePresseStampiMescoleSuOrdine_DaOrdine()

        ' Same flow as the routine above, but the source is a combination already placed on an
        ' order. Its notes and parameters are read from the on-order data, and the maintenance
        ' checks record True plus the current order key.
        Dim DBAzienda As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Transazione = DBAzienda.BeginTransaction

            Dim CombinazionePresseStampiMescole As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine(DBAzienda, Transazione, Request("chiavecombinazione"))
            ' A source on-order combination with Chiave zero or less aborts before any insert.
            If CombinazionePresseStampiMescole.Chiave <= 0 Then Throw New Exception("er_CombinazionePresseStampiMescoleSuOrdine")

            Dim FunzioniAttrezzature As New PWKernel.FunzioniAttrezzature(Login)
            Dim Attrezzatura As PWKernel.FunzioniAttrezzature.Attrezzatura = FunzioniAttrezzature.RecuperaAttrezzatura(DBAzienda, Transazione, CombinazionePresseStampiMescole.Stampo)

            If (Attrezzatura.CodiceProdotto & "").Trim = "" Then
                Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_attrezzaturanonimpostata", Request, "", "", "", "", "", ""))
            End If

            Dim NewChiave As Integer = FunzioniOrdiniProduzione.InserisciCombinazionePresseStampiMescoleSuOrdine(DBAzienda, Transazione, Request("chiaveordine"), _
                                                        CombinazionePresseStampiMescole.Pressa, CombinazionePresseStampiMescole.Stampo, CombinazionePresseStampiMescole.Mescola, CombinazionePresseStampiMescole.Prodotto, _
                                                        Request("chiavedettaglio"), Boolean.Parse(Request("risposta1")), Boolean.Parse(Request("risposta2")), Boolean.Parse(Request("risposta3")), _
                                                        CombinazionePresseStampiMescole.AttivaSegnalazione, CombinazionePresseStampiMescole.NumeroEsitiNegativi)
            If NewChiave <= 0 Then Throw New Exception("er_NewChiaveCombinazioneSuOrdine")

            Dim Note As ArrayList = FunzioniOrdiniProduzione.RecuperaNoteCombinazionePresseStampiMescoleSuOrdine(DBAzienda, Transazione, CombinazionePresseStampiMescole.Chiave, 0)
            For Each NotaCorrente As PWKernel.FunzioniCommenti.Nota In Note
                Dim Result As Integer = FunzioniOrdiniProduzione.InserisciNotaCombinazionePresseStampiMescoleSuOrdine(DBAzienda, Transazione, NewChiave, _
                                                              NotaCorrente.Nota, NotaCorrente.CampiCodice("UTENTECREAZIONE"), NotaCorrente.CampiCodice("DATACREAZIONE"), NotaCorrente.CampiCodice("UTENTEMODIFICA"), NotaCorrente.CampiCodice("DATAMODIFICA"))
                If Result <= 0 Then Throw New Exception("er_InserisciNotaCombinazionePresseStampiMescoleSuOrdine")
            Next

            ' The on-order parameter lookup takes the combination key as a string, hence the CStr.
            Dim Parametri As List(Of PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro) = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine_Parametri_DaChiaveCombinazione(DBAzienda, Transazione, CStr(CombinazionePresseStampiMescole.Chiave))
            For Each Parametro As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescole_Parametro In Parametri
                Dim Result As Boolean = FunzioniOrdiniProduzione.InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri(DBAzienda, Transazione, NewChiave, Parametro.Parametro, Parametro.ValoreTestuale, Parametro.ValoreNumerico1, Parametro.ValoreNumerico2, Parametro.TipoTolleranza, Parametro.Tolleranza)
                If Not Result Then Throw New Exception("er_InserisciCombinazionePresseStampiMescoleSuOrdine_Parametri")
            Next

            Dim PianiContrManutenAttrezzatura As ArrayList = FunzioniAttrezzature.RecuperaListaPianiContrManutenAttrezzatura(DBAzienda, Transazione, Attrezzatura.CodiceProdotto)
            For Each PianoContrManutenAttrezzatura As PWKernel.FunzioniAttrezzature.PianoContrManutenAttrezzatura In PianiContrManutenAttrezzatura

                If PianoContrManutenAttrezzatura.TipoCicloControllo = PWKernel.FunzioniAttrezzature.TipoCicloContrManutenAttrezzatura.Cambio_Combinazione_Pressa_Stampo Then

                    Dim BloccaUtil As Boolean = False
                    If PianoContrManutenAttrezzatura.ImpostaBloccoUtil = PWKernel.FunzioniAttrezzature.ImpostaBloccoUtilizzoAttrezzatura.Si Then
                        BloccaUtil = True
                    End If

                    ' CInt on "chiaveordine" throws if the request value is not numeric. That
                    ' happens inside the transaction, so the catch block rolls back all earlier
                    ' inserts.
                    Dim NewChiaveContrManutenDaEffettuare As Integer = FunzioniAttrezzature.InserisciContrManutenDaEffettuare(DBAzienda, Transazione, PianoContrManutenAttrezzatura.Chiave, PianoContrManutenAttrezzatura.CodiceProdotto, _
                                                    PianoContrManutenAttrezzatura.TipoControllo, PianoContrManutenAttrezzatura.Descrizione, CInt(Date.Now.ToString("yyyyMMdd")), "", PianoContrManutenAttrezzatura.ImpostaStatoAttrezzo, BloccaUtil, True, CInt(Request("chiaveordine")))
                    If NewChiaveContrManutenDaEffettuare <= 0 Then Throw New Exception("er_InserisciContrManutenDaEffettuare")

                End If

            Next

            Transazione.Commit()
            DBAzienda.Close()

            VaiSchedaOrdine("")

        Catch ex As Exception
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Sub

    ''' <summary>
    ''' When the request carries a non-blank "pressa", rewrites the order's stamping phase. Every
    ''' field is passed back as read, except the press, which is replaced, and a literal False
    ''' argument. If no stamping phase exists (Chiave zero or less), nothing is changed. A failed
    ''' update skips the window rebuild, because the exception jumps straight to the log.
    ''' </summary>
    Private Sub InserisciPressaCombinazione()

        Try
            If (Request("pressa") & "").Trim <> "" Then

                ' CInt throws on a missing or non-numeric "chiaveordine", which skips the rebuild
                ' below.
                Dim FasediProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzioneStampaggioDaChiaveOrdine(CInt(Request("chiaveordine")))
                If FasediProduzione.Chiave > 0 Then

                    If Not FunzioniOrdiniProduzione.ModificaFaseDiProduzione(FasediProduzione.Chiave, FasediProduzione.MagazzinoPrelievo, FasediProduzione.MagazzinoVersamento, FasediProduzione.SoggettaRilevazione, FasediProduzione.OperazioneEsterna, Request("pressa"), _
                            FasediProduzione.DataInizioPrevista, FasediProduzione.DataFinePrevista, FasediProduzione.Quantita, FasediProduzione.Sequenza, FasediProduzione.DataInizioProgr, FasediProduzione.DataFineProgr, False, FasediProduzione.Istruzioni) Then
                        Throw New Exception("er_ModificaFaseDiProduzione")
                    End If

                End If

            End If

            ' Runs after the optional update, so the rebuilt window reflects the new press. It
            ' also runs when no press was sent.
            GeneraWindowNuovaCombinazione()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region " Note Combinazione Ordine "

    ''' <summary>
    ''' Builds the 800x400 notes window inside the container named by "container2". It registers
    ''' keyboard managers under the names "windownote" and "toolwindownote".
    ''' </summary>
    Private Sub GeneraWindowNoteCombinazione()

        Try
            Dim Window As New WebWindow.WebWindow(Login, "windownote", True, Request("container2"))
            If Language.ContainsKey("gestionenote") Then
                Window.Title = Language.Item("gestionenote")
            Else
                Window.Title = "gestionenote"
            End If

            Window.Height = 400
            Window.Width = 800

            GeneraWindowNoteCombinazione_Tabella(Window)

            ' The close script deactivates the key lists by the same names passed to the two
            ' KeyboardManager instances below, so those names must stay in step.
            Window.OnCloseWindow = "DeActivateActionKeyList('windownote');DeActivateFunctionKeyList('toolwindownote');"
            Controls.Add(Window)

            Dim KeyboardAction As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' In view-only mode ("visualizzanote") Enter is not bound to the confirm button,
            ' because that mode has no insert footer to confirm.
            If Request("azione2") <> "visualizzanote" Then
                KeyboardAction.EnterKey = ClientID & "_ButtonConferma"
            End If

            Dim KeyboardList As New ControlliGrafici.KeyboardManager(Login, KeyboardAction, "windownote")
            Controls.Add(KeyboardList)

            'Dichiaro i comandi dinamici tastiera da associare alla windownote
            Dim FunctionKeyMgr As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindownote")
            Controls.Add(FunctionKeyMgr)

            ' Two empty DIVs with the fixed IDs Container4 and Container5 are added after the
            ' window. Their content is not set here.
            Dim ContainerMsg As New HtmlControls.HtmlGenericControl("DIV")
            ContainerMsg.ID = "Container4"
            Controls.Add(ContainerMsg)

            ContainerMsg = New HtmlControls.HtmlGenericControl("DIV")
            ContainerMsg.ID = "Container5"
            Controls.Add(ContainerMsg)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Opens its own connection, with no transaction, to load the on-order combination named by
    ''' "chiavecombinazione". It then fills the window with the header and a scroll table of notes.
    ''' Errors are logged, and the window is still added by the caller with whatever was built so
    ''' far.
    ''' </summary>
    Private Sub GeneraWindowNoteCombinazione_Tabella(ByRef Window As WebWindow.WebWindow)

        Dim DBAzienda As New Odbc.OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim CombinazionePresseStampiMescoleSuOrdine As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine = FunzioniOrdiniProduzione.RecuperaCombinazionePresseStampiMescoleSuOrdine(DBAzienda, Request("chiavecombinazione"))
            ' A combination key of zero or less stops before any header or table is added to the
            ' window.
            If CombinazionePresseStampiMescoleSuOrdine.Chiave <= 0 Then Throw New Exception("er_CombinazionePresseStampiMescoleSuOrdine")

            GeneraWindowNoteCombinazione_Tabella_Intestazione(DBAzienda, Window, CombinazionePresseStampiMescoleSuOrdine)

            Dim MyScroll As ControlliGrafici.ScrollTable
            ' View-only mode gets a 300-pixel scroll area, other modes 200. Only the non-view
            ' modes add the insert footer below the rows.
            If Request("azione2") = "visualizzanote" Then
                MyScroll = New ControlliGrafici.ScrollTable(Login, ClientID, "scrollnote", 300, True, 700, True, True)
            Else
                MyScroll = New ControlliGrafici.ScrollTable(Login, ClientID, "scrollnote", 200, True, 700, True, True)
            End If
            Window.Controls.Add(MyScroll)
            MyScroll.Header = GeneraWindowNoteCombinazione_Tabella_Header()
            ' The rows are read with the same open connection, so the connection is closed only
            ' after Body has been built.
            MyScroll.Body = GeneraWindowNoteCombinazione_Tabella_Dati(DBAzienda, CombinazionePresseStampiMescoleSuOrdine)
            If Request("azione2") <> "visualizzanote" Then
                MyScroll.Footer = GeneraWindowNoteCombinazione_Tabella_Inserisci()
            End If

            DBAzienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds the notes header: an icon cell spanning two rows, the localized explanation, and a
    ''' second row whose cell is filled by ..._DatiRiga from the combination and DBData. Cell
    ''' spacing here is 0, where the new-combination header uses 3. Exceptions are logged and
    ''' nothing is added to the window.
    ''' </summary>
    Private Sub GeneraWindowNoteCombinazione_Tabella_Intestazione(ByRef DBData As OdbcConnection, ByRef Window As WebWindow.WebWindow, ByVal CombinazionePresseStampiMescoleSuOrdine As PWKernel.FunzioniOrdiniProduzione.CombinazionePresseStampiMescoleSuOrdine)

        Try
            Dim TabIntestazione As New Table
            TabIntestazione.CssClass = "WhiteTable"
            TabIntestazione.Width = Unit.Percentage(100)
            TabIntestazione.CellPadding = 3
            TabIntestazione.CellSpacing = 0

            Dim Riga As New TableRow
            Dim Cella As New TableCell

            Cella.Width = Unit.Pixel(60)
            Cella.RowSpan = 2
            Dim Immagine As New HtmlControls.HtmlGenericControl("DIV")
            Immagine.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(Immagine)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"

            ' Falls back to the raw key text when Language has no translation.
            If Language.ContainsKey("spiegazionegestionenote") Then
                Cella.Text = Language.Item("spiegazionegestionenote")
            Else
                Cella.Text = "spiegazionegestionenote"
            End If

            Riga.Cells.Add(Cella)
            TabIntestazione.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            GeneraWindowNoteCombinazione_Tabella_Intestazione_DatiRiga(DBData, Cella, CombinazionePresseStampiMescoleSuOrdine)
            Riga.Cells.Add(Cella)
            TabIntestazione.Rows.Add(Riga)

            ' The header is attached before the caller adds the scroll table, so it appears above
            ' the notes list.
            Window.Controls.Add(TabIntestazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

End Class
