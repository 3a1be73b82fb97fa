' Builds the pop-up windows that a proforma invoice control uses to link a sales order to the
' invoice and to insert or edit header notes, and handles the database side of linking and
' unlinking. Every window is rebuilt on each AJAX round trip, so the request parameters hold the
' state between steps. Each client change or confirm click posts the current field values back
' through AjaxExecute into the container named by "container2", and the same generator renders the
' next step. Link creation, link deletion and note validation read the same request parameters
' that the windows send. Every method logs its exceptions through Utility.LogRecord instead of
' raising them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan
Imports ControlliGrafici
Imports PWKernel
Imports PopUpRicerca
Imports System.Web
Imports WebWindow

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    'Funzioni Varie
    Private FunzioniLegami As PWKernel.FunzioniLegami

#Region "LegamiOrdiniVendita"

    ''' <summary>
    ''' Renders the document-link window as a wizard. First comes a type dropdown, then an order
    ''' search once "tipodocumento" is set, then a summary and a confirm button once "chiavelegame"
    ''' is set. Each step is shown or hidden only by which request parameters are present. If an
    ''' exception occurs it is logged, and the table is not added, but the header already added by
    ''' the intestazione call stays in the window.
    ''' </summary>
    Private Sub GeneraWindowLegaDocumento_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Errore As String)

        Try
            ' The server-side values are JavaScript-encoded because the link ends up inside
            ' single-quoted JavaScript string literals in onchange and onclick handlers.
            Dim Link As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app") & "")
            Link &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page") & "")
            Link &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione") & "")
            ' This is not a server value: the quotes close and reopen the JS string, so the
            ' browser reads the dropdown's value when the handler runs. For example, picking
            ' "ordinevendita" sends "&tipodocumento=ordinevendita".
            Link &= "&tipodocumento='+ $('" & Me.ClientID & "_DropTipoDocumento').value +'"
            ' Link is passed to GeneraUrl before any copy of it is taken. Every handler built
            ' below therefore starts from whatever Link holds after this call.
            GeneraUrl(Link, False, False, True)

            GeneraWindowLegaDocumento_Tabella_Intestazione(Window)

            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim Riga As System.Web.UI.WebControls.TableRow
            Dim Cella As System.Web.UI.WebControls.TableCell

            ' This spacer row spans both columns of the two-column label and value layout that the
            ' following rows use.
            Riga = New System.Web.UI.WebControls.TableRow
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.ColumnSpan = 2
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Riga = New System.Web.UI.WebControls.TableRow
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.Width = Unit.Percentage(35)
            Cella.CssClass = "BlueCell"
            Cella.Text = "Scegli tipo documento"
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(65)


            Dim DropTipoDocumento As New DropDownList
            DropTipoDocumento.ID = "DropTipoDocumento"

            ' The empty first entry means that with no "tipodocumento" parameter nothing
            ' meaningful is selected, and steps two and three stay hidden.
            Dim Item As New ListItem("", "")
            DropTipoDocumento.Items.Add(Item)

            Item = New ListItem("Ordine vendita", "ordinevendita")
            DropTipoDocumento.Items.Add(Item)
            ' Changing the type switches off the window's keyboard lists and re-posts the link,
            ' with the new type, into the "container2" target. The window is then rebuilt at step
            ' two.
            DropTipoDocumento.Attributes.Add("onchange", "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & Link & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlegamidocumento');")


            ' Restores the choice made in the previous round trip, so the rebuilt window shows the
            ' type the user picked.
            DropTipoDocumento.SelectedValue = Request("tipodocumento") & ""
            Cella.Controls.Add(DropTipoDocumento)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)


            ' Step two is rendered only after a type has been chosen. Only "ordinevendita" fills
            ' the label and value cells; any other value gives an empty row.
            If (Request("tipodocumento") & "") <> "" Then
                Riga = New System.Web.UI.WebControls.TableRow
                Cella = New System.Web.UI.WebControls.TableCell
                Cella.Width = Unit.Percentage(35)
                Cella.CssClass = "BlueCell"

                Select Case Request("tipodocumento")
                    Case "ordinevendita"
                        Cella.Text = "Ordine vendita"
                End Select

                Riga.Cells.Add(Cella)

                Cella = New System.Web.UI.WebControls.TableCell

                Select Case Request("tipodocumento")
                    Case "ordinevendita"

                        ' The search looks up sales order headers. It stores the CHIAVE column as
                        ' its value and shows NUMEROORDINE beside it. Its pop-up results are
                        ' placed in the Container4 and Container5 elements, addressed by this
                        ' control's client ID.
                        Dim RicercaOrdine As New PopUpRicerca.PopupRicerca(Login, "RicercaDocumento", "dt_ordven_head", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                        RicercaOrdine.Width = Unit.Percentage(98)
                        RicercaOrdine.CodeField = "CHIAVE"
                        RicercaOrdine.DescriptionField = "NUMEROORDINE"
                        RicercaOrdine.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                        ' A key from the previous round trip pre-fills the search, so the chosen
                        ' order survives the rebuild that its own change handler triggers.
                        If (Request("chiavelegame") & "").Trim <> "" Then
                            RicercaOrdine.Value = Request("chiavelegame")
                        End If
                        Dim LinkOrdine As String = Link
                        ' The selected key is read at click time from the search's hidden field,
                        ' whose client ID is the control's ID plus "_RicercaDocumento_Hidden".
                        LinkOrdine &= "&chiavelegame='+ $('" & Me.ClientID & "_RicercaDocumento_Hidden').value +'"
                        RicercaOrdine.OnChangeValue = "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & LinkOrdine & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlegamidocumento');"
                        RicercaOrdine.HighLight = True
                        Cella.Controls.Add(RicercaOrdine)
                End Select


                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

            End If


            ' Step three appears only once an order key is present. It confirms the choice and
            ' offers the button that commits the link.
            If (Request("chiavelegame") & "").Trim <> "" Then
                Riga = New System.Web.UI.WebControls.TableRow
                Cella = New System.Web.UI.WebControls.TableCell
                Cella.ColumnSpan = 2
                Cella.Text = "&nbsp;"
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)


                Riga = New System.Web.UI.WebControls.TableRow
                Cella = New System.Web.UI.WebControls.TableCell
                Cella.ColumnSpan = 2

                Select Case Request("tipodocumento")
                    Case "ordinevendita"

                        ' The order header stores its date as a yyyyMMdd string. ParseExact needs
                        ' exactly eight digits in that layout, and the date is shown again as
                        ' dd/MM/yyyy. A differently formatted value throws, which is logged by the
                        ' catch below.
                        Dim TestataOrdine As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(Request("chiavelegame"))
                        Cella.Text = "Hai seleziato l'ordine <b>" & TestataOrdine.NumeroOrdine & "</b> del " & Date.ParseExact(TestataOrdine.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")

                End Select

                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

                Riga = New System.Web.UI.WebControls.TableRow
                Cella = New System.Web.UI.WebControls.TableCell
                Cella.ColumnSpan = 2
                Cella.HorizontalAlign = HorizontalAlign.Right

                Dim ButtonConferma As New HtmlInputButton

                ButtonConferma.ID = "ButtonConferma"
                ButtonConferma.Attributes.Add("class", "ButtonBlue")

                ' The localized caption is used when the language dictionary has the key;
                ' otherwise the raw key is shown as the caption, following the same pattern used
                ' throughout.
                If Language.ContainsKey("conferma") Then
                    ButtonConferma.Value = Language("conferma")
                Else
                    ButtonConferma.Value = "conferma"
                End If

                Dim LInkConferma As String = Link
                LInkConferma &= "&chiavelegame='+ $('" & Me.ClientID & "_RicercaDocumento_Hidden').value +'"

                ' The confirm request matches the step-two request except for "confermato=true".
                ' That flag is what separates a confirmation from a plain re-render.
                ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');AjaxExecute('" & LInkConferma & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowlegamidocumento')")
                Cella.Controls.Add(ButtonConferma)
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)
            End If

            ' Any non-empty Errore shows the same fixed message; the content of Errore itself is
            ' not displayed.
            If Errore <> "" Then
                Riga = New System.Web.UI.WebControls.TableRow
                Cella = New System.Web.UI.WebControls.TableCell

                Cella.ColumnSpan = 2
                Cella.CssClass = "BoldRedCell"
                Cella.Text = "Errore durante creazione legame"

                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)

            End If


            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the window's header strip: an icon cell 60 pixels wide styled by the "FatturaVendita"
    ''' class, then the localized "legamidocumento" caption. It is added before the main table, so
    ''' it renders above it.
    ''' </summary>
    Private Sub GeneraWindowLegaDocumento_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try

            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3

            Dim Riga As TableRow
            Dim Cella As TableCell

            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)

            Dim ImgDiv As New HtmlGenericControl("DIV")
            ImgDiv.Attributes.Add("class", "FatturaVendita")
            Cella.Controls.Add(ImgDiv)

            Riga.Cells.Add(Cella)

            Cella = New TableCell
            If Language.ContainsKey("legamidocumento") Then
                Cella.Text = Language("legamidocumento")
            Else
                Cella.Text = "legamidocumento"
            End If

            Riga.Cells.Add(Cella)


            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ''' <summary>
    ''' Stores a link between the order chosen in "chiavelegame" and the invoice in "chiavefattura".
    ''' The order is passed as the first key with type ORDINEVENDITA, and the invoice as the second
    ''' key with type FATTURAPROFORMA. Only "ordinevendita" is handled; any other or missing type
    ''' leaves legameok False, so False is returned without a database call. Exceptions also yield
    ''' False.
    ''' </summary>
    Private Function CreaLegameDocumentoManuale() As Boolean

        Try


            Dim Legami As New PWKernel.FunzioniLegami(Login)
            Dim legameok As Boolean
            Select Case Request("tipodocumento")
                Case "ordinevendita"
                    legameok = Legami.InserisciLegame(Login.DBAziendaString, "dt_legami", Request("chiavelegame"), Request("chiavefattura"), "ORDINEVENDITA", "FATTURAPROFORMA", True)
            End Select

            Return legameok

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Removes the link described by the padre and figlio key and type parameters. It returns True
    ''' only when EliminaLegame reports a count above zero, so removing a link that does not exist
    ''' returns False, as does any exception.
    ''' </summary>
    Private Function EliminaLegameDocumentoManuale() As Boolean

        Try

            Dim Legami As New PWKernel.FunzioniLegami(Login)
            Return (Legami.EliminaLegame(Login.DBAziendaString, "dt_legami", Request("chiavepadre"), Request("tipopadre"), 0, Request("chiavefiglio"), Request("tipofiglio"), 0, True) > 0)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recalculates the invoice's links over an ODBC connection opened from the company connection
    ''' string. It then redirects to the invoice card with "ok_calcolalegami" on success or
    ''' "er_calcolalegami" on any failure.
    ''' </summary>
    Private Sub CalcolaLegami()

        Dim Connessione As New Data.Odbc.OdbcConnection
        Dim Risultato As Boolean

        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()


            ' This uses the class-level FunzioniLegami field, while the create and delete methods
            ' above each build their own instance.
            Risultato = FunzioniLegami.RicalcolaLegamiCicloAtt_FatPro(Connessione, Request("chiavefattura") & "")

            If Risultato = False Then
                ' A False result is turned into an exception. It then takes the same path as real
                ' errors: it is logged with the invoice key in its message, and the error redirect
                ' is made.
                Throw New Exception("er_RicalcolaLegamiCicloAtt_FatPro_" & Request("chiavefattura") & "")
            End If
            Connessione.Close()

            VaiSchedaFatturaProforma("ok_calcolalegami", "")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_calcolalegami", "")
        Finally

            ' Close is skipped when it has already happened, which covers both the normal path
            ' (closed before the redirect) and failures that occur before Open succeeds.
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If

        End Try

    End Sub


#End Region

#Region "Operazioni Note Testata"

    ''' <summary>
    ''' Creates the header-note window and adds it to this control, with its title chosen by
    ''' "azione". An "azione" that is neither the insert nor the modify value leaves the title
    ''' unset. The window is 900 by 320. Its content is built before the window is added to the
    ''' control tree.
    ''' </summary>
    Private Sub GeneraWindowOperazioniNoteTestataProforma()


        Try

            Dim WindowNota As New WebWindow.WebWindow(Login, "windownotetestata", True, Request("container2"))
            If (Request("azione") & "") = "inseriscinotatestataproforma" Then
                If Language.ContainsKey("inseriscinota") Then
                    WindowNota.Title = Language("inseriscinota")
                Else
                    WindowNota.Title = "inseriscinota"
                End If
            Else
                If (Request("azione") & "") = "modificanotatestataproforma" Then
                    If Language.ContainsKey("modificanota") Then
                        WindowNota.Title = Language("modificanota")
                    Else
                        WindowNota.Title = "modificanota"
                    End If
                End If
            End If
            WindowNota.Width = 900
            WindowNota.Height = 320
            GeneraWindowOperazioniNoteTestataProforma_Tabella(WindowNota)
            ' On close, the same window and toolbar keyboard lists are switched off as in the
            ' confirm handler, using the ids given to the two KeyboardManager instances below.
            WindowNota.OnCloseWindow = "DeActivateActionKeyList('windownotetestata');DeActivateFunctionKeyList('toolwindownotetestata');"

            Me.Controls.Add(WindowNota)
            Dim GestioneTastieraWindow As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListAction, "windownotetestata")
            Me.Controls.Add(GestioneTastieraWindow)

            Dim DivTastieraToolWindow As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindownotetestata")
            Me.Controls.Add(DivTastieraToolWindow)

            ' Container4 and Container5 are the host elements that the argument search and the
            ' expiry date picker refer to by this control's client ID. They must be added
            ' alongside the window, or those pop-ups have nowhere to render.
            Dim DivScadenza As New HtmlGenericControl("DIV")
            DivScadenza.ID = "Container4"
            Me.Controls.Add(DivScadenza)

            DivScadenza = New HtmlGenericControl("DIV")
            DivScadenza.ID = "Container5"
            Me.Controls.Add(DivScadenza)



        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try


    End Sub

    ''' <summary>
    ''' Fills the note window in one of two layouts. Constant-area notes get an argument search and
    ''' an expiry date; other notes get a position dropdown and a "print on invoice" checkbox. Both
    ''' layouts share the note text box and the confirm button. Each field takes its value first
    ''' from the request, then from the stored note when modifying, then from a default.
    ''' </summary>
    Private Sub GeneraWindowOperazioniNoteTestataProforma_Tabella(ByRef Window As WebWindow.WebWindow)
        Try


            GeneraWindowOperazioniNoteTestataProforma_Tabella_Intestazione(Window)


            Dim NotaTestataProforma As FunzioniCommenti.Nota = Nothing

            ' The stored note is loaded only in modify mode; on insert, NotaTestataProforma keeps
            ' the value Nothing.
            If (Request("azione")) = "modificanotatestataproforma" Then
                NotaTestataProforma = FunzioniFattureProforma.RecuperaNotaTestataFatturaProforma(Request("chiavenota"), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.UsaCampi)
            End If


            Dim IsNotaAreaCostante As Boolean = False

            ' The constant layout is chosen either by the "notecomm" tab or by an existing note
            ' whose TIPONOTA is the constant type. Because OrElse short-circuits, the note is not
            ' inspected when the tab already decides.
            If (Request("tab") & "").Trim = "notecomm" OrElse (NotaTestataProforma.Chiave > 0 AndAlso NotaTestataProforma.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Costante) Then
                IsNotaAreaCostante = True
            End If

            Dim Tabella As New System.Web.UI.WebControls.Table

            Tabella.CssClass = "SmallPadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim Cella As System.Web.UI.WebControls.TableCell
            Dim Riga As System.Web.UI.WebControls.TableRow


            Riga = New System.Web.UI.WebControls.TableRow
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "PadCell"

            Dim TabellaSplitTestataRighe As New System.Web.UI.WebControls.Table
            TabellaSplitTestataRighe.CssClass = "WhiteTable"
            TabellaSplitTestataRighe.CellSpacing = 0
            TabellaSplitTestataRighe.CellPadding = 3
            TabellaSplitTestataRighe.Width = Unit.Percentage(100)

            Dim RigaProgrammazione As System.Web.UI.WebControls.TableRow = Nothing
            Dim CellProgrammazione As System.Web.UI.WebControls.TableCell = Nothing

            ' This row has four cells (20, 30, 20 and 30 percent) for the argument label, the
            ' argument search, the date label and the date picker.
            If IsNotaAreaCostante = True Then

                RigaProgrammazione = New TableRow
                CellProgrammazione = New TableCell
                CellProgrammazione.Width = Unit.Percentage(20)
                CellProgrammazione.CssClass = "BlueCell"
                CellProgrammazione.HorizontalAlign = HorizontalAlign.Center

                If Language.ContainsKey("argomento") Then
                    CellProgrammazione.Text = Language("argomento")
                Else
                    CellProgrammazione.Text = "argomento"
                End If

                RigaProgrammazione.Cells.Add(CellProgrammazione)

                CellProgrammazione = New TableCell
                CellProgrammazione.Width = Unit.Percentage(30)

                ' Searches the "an_argomentinote" table. The confirm link later reads its hidden
                ' field, with client ID suffix "_RicercaArgomentoNota_Hidden".
                Dim RicercaArgomentoNota As New PopUpRicerca.PopupRicerca(Login, "RicercaArgomentoNota", "an_argomentinote", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                RicercaArgomentoNota.Width = Unit.Percentage(90)


                ' A value from the request wins over the stored note, so a re-render keeps what
                ' the user typed rather than resetting it to the saved value.
                If (Request("argomentonota") & "").Trim <> "" Then
                    RicercaArgomentoNota.Value = Request("argomentonota")
                Else
                    If (Request("azione")) = "modificanotatestataproforma" Then
                        RicercaArgomentoNota.Value = NotaTestataProforma.CampiCodice("ARGOMENTONOTA")
                    End If
                End If


                CellProgrammazione.Controls.Add(RicercaArgomentoNota)
                RigaProgrammazione.Cells.Add(CellProgrammazione)

                CellProgrammazione = New TableCell
                CellProgrammazione.Width = Unit.Percentage(20)
                CellProgrammazione.CssClass = "BlueCell"
                CellProgrammazione.HorizontalAlign = HorizontalAlign.Center

                If Language.ContainsKey("datascadenza") Then
                    CellProgrammazione.Text = Language("datascadenza")
                Else
                    CellProgrammazione.Text = "datascadenza"
                End If

                RigaProgrammazione.Cells.Add(CellProgrammazione)

                CellProgrammazione = New TableCell
                CellProgrammazione.Width = Unit.Percentage(30)

                Dim DataScadenza As SelezionaData.SelezionaData
                ' The picker's day, month and year inputs are read back in the confirm link
                ' through the client IDs "_DataScadenza_Giorno", "_Mese" and "_Anno".
                DataScadenza = New SelezionaData.SelezionaData(Login, "DataScadenza", Me.ClientID & "_Container4", False)
                DataScadenza.Width = Unit.Percentage(85)

                If (Request("datascadenza") & "") <> "" Then
                    DataScadenza.Parse(Request("datascadenza"))
                Else
                    If (Request("azione")) = "modificanotatestataproforma" Then
                        DataScadenza.Parse(NotaTestataProforma.CampiCodice("DATASCADENZA"))
                    End If
                End If


                CellProgrammazione.Controls.Add(DataScadenza)
                RigaProgrammazione.Cells.Add(CellProgrammazione)

                TabellaSplitTestataRighe.Rows.Add(RigaProgrammazione)


            Else

                ' This row also has four cells: the position dropdown, the label, the checkbox and
                ' an empty filler. The filler keeps the column count equal to the four used by the
                ' rows below.
                RigaProgrammazione = New TableRow
                CellProgrammazione = New TableCell
                CellProgrammazione.HorizontalAlign = HorizontalAlign.Center
                CellProgrammazione.Width = Unit.Percentage(80)

                Dim DropPosizione As DropDownList = New DropDownList
                DropPosizione.ID = "DropPosizione"
                DropPosizione.CssClass = "InputRed"
                DropPosizione.Width = Unit.Percentage(95)

                Dim ItemPosizione As ListItem
                ItemPosizione = New ListItem
                ItemPosizione.Value = "TESTATA"
                If Language.ContainsKey("notatestata") Then
                    ItemPosizione.Text = Language("notatestata")
                Else
                    ItemPosizione.Text = "notatestata"
                End If

                DropPosizione.Items.Add(ItemPosizione)

                ItemPosizione = New ListItem
                ItemPosizione.Value = "FONDO"
                If Language.ContainsKey("notafondo") Then
                    ItemPosizione.Text = Language("notafondo")
                Else
                    ItemPosizione.Text = "notafondo"
                End If

                DropPosizione.Items.Add(ItemPosizione)

                ' The order of precedence is the request value, then the stored POSIZIONE when
                ' modifying, then "FONDO" for a new note.
                If (Request("posizione") & "").Trim <> "" Then
                    DropPosizione.SelectedValue = Request("posizione")
                Else
                    If (Request("azione")) = "modificanotatestataproforma" Then
                        DropPosizione.SelectedValue = NotaTestataProforma.CampiCodice("POSIZIONE")
                    Else
                        DropPosizione.SelectedValue = "FONDO"
                    End If
                End If

                CellProgrammazione.Controls.Add(DropPosizione)

                RigaProgrammazione.Cells.Add(CellProgrammazione)


                CellProgrammazione = New TableCell
                CellProgrammazione.Width = Unit.Percentage(15)

                If Language.ContainsKey("riportasufattura") Then
                    CellProgrammazione.Text = Language("riportasufattura")
                Else
                    CellProgrammazione.Text = "riportasufattura"
                End If

                RigaProgrammazione.Cells.Add(CellProgrammazione)


                CellProgrammazione = New TableCell
                CellProgrammazione.Width = Unit.Percentage(5)

                Dim CheckRiportaNotaSuFattura As HtmlInputCheckBox = New HtmlInputCheckBox
                CheckRiportaNotaSuFattura.ID = "CheckRiportaNotaSuFattura"

                If (Request("riportanotasufattura") & "").Trim <> "" Then
                    ' The client sends the checkbox state as the JavaScript boolean text "true" or
                    ' "false", which Boolean.Parse accepts in any case. The stored FATTURA field
                    ' is parsed the same way.
                    CheckRiportaNotaSuFattura.Checked = Boolean.Parse(Request("riportanotasufattura"))
                Else
                    If (Request("azione")) = "modificanotatestataproforma" Then
                        CheckRiportaNotaSuFattura.Checked = Boolean.Parse(NotaTestataProforma.CampiCodice("FATTURA"))
                    End If
                End If

                CellProgrammazione.Controls.Add(CheckRiportaNotaSuFattura)

                RigaProgrammazione.Cells.Add(CellProgrammazione)

                CellProgrammazione = New TableCell
                RigaProgrammazione.Cells.Add(CellProgrammazione)

                TabellaSplitTestataRighe.Rows.Add(RigaProgrammazione)

            End If


            ' This spacer and the following rows span four columns, matching the four cells of
            ' either layout above.
            RigaProgrammazione = New System.Web.UI.WebControls.TableRow
            CellProgrammazione = New System.Web.UI.WebControls.TableCell
            CellProgrammazione.ColumnSpan = 4
            CellProgrammazione.Text = "&nbsp;"
            RigaProgrammazione.Cells.Add(CellProgrammazione)
            TabellaSplitTestataRighe.Rows.Add(RigaProgrammazione)

            RigaProgrammazione = New System.Web.UI.WebControls.TableRow
            RigaProgrammazione.VerticalAlign = VerticalAlign.Middle
            CellProgrammazione = New System.Web.UI.WebControls.TableCell
            CellProgrammazione.ColumnSpan = 4
            CellProgrammazione.Width = Unit.Percentage(100)
            CellProgrammazione.HorizontalAlign = HorizontalAlign.Center
            Dim textnota As New TextBox
            textnota.Width = Unit.Percentage(95)

            Utility.AssegnaAttributiTextNota(textnota)
            textnota.ID = "TextNota"
            ' The note is limited to 8000 characters. The request value passes through
            ' Utility.ValidateString with mode 11 before it is shown again.
            textnota.MaxLength = 8000
            textnota.CssClass = "InputRed"
            textnota.TextMode = TextBoxMode.MultiLine
            textnota.Rows = 10
            If (Request("nota") & "").Trim <> "" Then
                textnota.Text = Utility.ValidateString(Request("nota") & "", 11)
            Else
                If (Request("azione")) = "modificanotatestataproforma" Then
                    textnota.Text = NotaTestataProforma.Nota
                End If
            End If

            ' The auto-tick handler is added only in the non-constant layout, the only layout
            ' where the checkbox exists. Typing text ticks "print on invoice", and clearing the
            ' box unticks it.
            If IsNotaAreaCostante = False Then

                textnota.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextNota').value !=''){$('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked = false}")

            End If

            CellProgrammazione.Controls.Add(textnota)
            RigaProgrammazione.Cells.Add(CellProgrammazione)
            TabellaSplitTestataRighe.Rows.Add(RigaProgrammazione)

            RigaProgrammazione = New TableRow
            CellProgrammazione = New TableCell
            CellProgrammazione.HorizontalAlign = HorizontalAlign.Right
            CellProgrammazione.ColumnSpan = 4

            Dim ButtonConfermaCommento As New HtmlInputButton
            ButtonConfermaCommento.ID = "ButtonConfermaCommento"
            ButtonConfermaCommento.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                ButtonConfermaCommento.Value = Language("conferma")
            Else
                ButtonConfermaCommento.Value = "conferma"
            End If

            Dim LinkConferma As String

            ' The confirm link rebuilds the base parameters from scratch rather than reusing the
            ' incoming query. "azione" is passed through ValidateString with mode 5 as well as
            ' being JavaScript-encoded.
            LinkConferma = "app=" & HttpUtility.JavaScriptStringEncode(Request("app") & "")
            LinkConferma &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page") & "")
            LinkConferma &= "&azione=" & HttpUtility.JavaScriptStringEncode(Utility.ValidateString(Request("azione") & "", 5) & "")

            GeneraUrl(LinkConferma, False, True, True)



            ' The note key is sent under both "chiave" and "chiavenota", so both names carry the
            ' same value on the confirm request.
            LinkConferma &= "&chiave=" & Utility.ValidateString(Request("chiavenota") & "", 5)
            LinkConferma &= "&chiavenota=" & Utility.ValidateString(Request("chiavenota") & "", 5)
            ' At click time the note text goes through encodeURIComponent and then escape. It is
            ' therefore encoded twice before being put into the AJAX parameters.
            LinkConferma &= "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"


            If IsNotaAreaCostante = True Then
                ' Constant notes always send "false" here. This keeps "riportanotasufattura"
                ' non-empty, so the validation below does not reject them for lacking the
                ' checkbox.
                LinkConferma &= "&riportanotasufattura=false"
                LinkConferma &= "&argomentonota='+ encodeURIComponent($('" & Me.ClientID & "_RicercaArgomentoNota_Hidden').value)+'"
                ' Each date part is zero-padded: year to 4 digits, month and day to 2. For
                ' example, month "3" and day "7" become "03" and "07", so the parameter is always
                ' an eight-digit year-month-day string.
                LinkConferma &= "&datascadenza='+PadLeftNumber($('" & Me.ClientID & "_DataScadenza_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_DataScadenza_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_DataScadenza_Giorno').value,2) +'"

            Else
                LinkConferma &= "&posizione='+ encodeURIComponent($('" & Me.ClientID & "_DropPosizione').value)+'"
                ' The checked property is a JS boolean, so the parameter becomes the text "true"
                ' or "false" that Boolean.Parse reads on the next render.
                LinkConferma &= "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked)+'"
            End If

            ' "confermato=true" is appended last, after the layout-specific fields, and marks the
            ' request as a save rather than a re-render.
            LinkConferma &= "&confermato=true"

            ButtonConfermaCommento.Attributes.Add("onclick", "DeActivateActionKeyList('windownotetestata');DeActivateFunctionKeyList('toolwindownotetestata');AjaxExecute('" & LinkConferma & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windownotetestata');")
            CellProgrammazione.Controls.Add(ButtonConfermaCommento)
            RigaProgrammazione.Cells.Add(CellProgrammazione)
            TabellaSplitTestataRighe.Rows.Add(RigaProgrammazione)

            Cella.Controls.Add(TabellaSplitTestataRighe)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

            ' When the window opens, focus goes to the note text box, using the client ID it got
            ' through this control's naming container.
            Window.AttivaFocus = Me.ClientID & "_TextNota"

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the note window's header strip: an icon cell 60 pixels wide with the "IconDivMedium
    ''' FattureVendita" classes, and the localized "intestazionenotetestata" caption in a blue cell.
    ''' </summary>
    Private Sub GeneraWindowOperazioniNoteTestataProforma_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try

            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As TableRow
            Dim Cella As TableCell

            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)

            Dim ImgDiv As New HtmlGenericControl("DIV")
            ImgDiv.Attributes.Add("Class", "IconDivMedium FattureVendita")
            Cella.Controls.Add(ImgDiv)

            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionenotetestata") Then
                Cella.Text = Language("intestazionenotetestata")
            Else
                Cella.Text = "intestazionenotetestata"
            End If

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Validates a submitted header note and returns a message key, or an empty string when the
    ''' data is acceptable. The checks run in order and the first failure is returned. Position is
    ''' required only on the "note" tab; the note text and the print flag are always required. An
    ''' exception returns "er_ControllaVuotoCommento".
    ''' </summary>
    Private Function ControllaDatiNotaTestataProforma() As String

        Try


            If (Request("tab") & "").Trim = "note" Then

                If (Request("posizione") & "").Trim = "" Then
                    Return "at_vuotoposizione"
                End If

            End If

            If (Request("nota") & "").Trim = "" Then
                Return "at_vuotonota"
            End If

            ' An empty flag means the value never arrived. The client always sends "true" or
            ' "false" here, including the fixed "false" for constant notes, so a normal submission
            ' passes this check.
            If (Request("riportanotasufattura") & "").Trim = "" Then
                Return "at_vuotoriportanotasufattura"
            End If

            Return String.Empty

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaVuotoCommento"
        End Try

    End Function

#End Region
End Class
