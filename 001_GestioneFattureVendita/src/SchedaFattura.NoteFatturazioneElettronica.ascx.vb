' Builds the notes tab and the electronic-invoicing tab of the invoice card as dynamic Web
' controls added to this user control. StampaTabellaNote opens a second connection for user-name
' lookups, adds the notes toolbar and a scroll table, and fills it with one nested table per note
' from StampaTabellaNote_Nota, which uses the invoice connection for argument descriptions and the
' second connection for users. The tab request value picks internal or commercial notes and the
' insert button title, and the GESTISCINOTE flags gate the insert, edit and delete actions.
' StampaTabellaFatturazioneElettronica combines a button-less toolbar, the header built here and
' the data rows from StampaTabellaFatturazioneElettronica_RigheDati. Each method logs its own
' exceptions and keeps going, so a failure leaves a part of the page empty instead of stopping the
' whole render.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniCorrispettivi
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniClienti
Imports PWKernel.FunzioniFornitori
Imports PWKernel.FunzioniBanche
Imports TelnoVan.FunzioniPostalizzazione
Imports PWKernel.FunzioniPagamenti
Imports SelDataWC
Imports PWKernel.FunzioniGeneriche
Imports PWKernel.FunzioniArticoli
Imports PWKernel.FunzioniFattureVendita
Imports ControlliGrafici
Imports System.Web.UI.HtmlControls.HtmlInputCheckBox
Imports System.Web.UI.HtmlControls.HtmlTextArea


Partial Public Class SchedaFattura
    Inherits System.Web.UI.UserControl


#Region "Tabella Note"

    ''' <summary>
    ''' Two connections are used: DBData, passed in, for the notes and their arguments, and DBSys,
    ''' opened here from Login.DBString, only for the an_utenti name lookups in
    ''' StampaTabellaNote_Nota. DBSys is closed at the end of the Try, and the Finally closes it
    ''' again whenever an exception stopped the Try before that point.
    ''' </summary>
    Private Sub StampaTabellaNote(ByRef DBData As Odbc.OdbcConnection)
        Dim DBSys As New Odbc.OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            'Dichiara toolbar note
            StampaTabellaNote_ToolBar()

            'Dichiara le note
            Dim body As New ScrollTable(Login, Me.ClientID, "containernote", 95, False, 0, True, True)
            ' The scroll table is on the page before its content exists; Body is assigned only
            ' after the loop, so an exception in between leaves the scroll table in place with no
            ' body.
            Me.Controls.Add(body)


            Dim tabella As New Table()
            tabella.Width = Unit.Percentage(100)
            tabella.CssClass = "PadTable"

            ' A tab value other than "note" or "notecomm" leaves this variable at the default
            ' (zero) member of the enumeration, and that value is what gets passed to the lookup.
            Dim NoteDaRecuperare As PWKernel.FunzioniCommenti.NoteDaRecuperare
            If (Request("tab") & "").Trim() = "note" Then
                NoteDaRecuperare = PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteInterne
            ElseIf (Request("tab") & "").Trim() = "notecomm" Then
                NoteDaRecuperare = PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteCommerciali
            End If
            Dim ElencoNote As ArrayList = FunzioniFattureVendita.RecuperaNoteTestataFatturaVendita(DBData, Request.Item("chiavefattura"), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NessunaModifica, NoteDaRecuperare)

            ' If the lookup returns Nothing, the For Each throws, the catch logs it and the scroll
            ' table gets no body.
            For Each Nota As PWKernel.FunzioniCommenti.Nota In ElencoNote
                Dim riga As New TableRow
                Dim cella As New TableCell
                cella.CssClass = "PadCell"
                ' A note whose table could not be built (Nothing) still gets its row, with an
                ' empty cell.
                Dim tabellaNota As Table = StampaTabellaNote_Nota(DBData, DBSys, Nota)
                If tabellaNota IsNot Nothing Then cella.Controls.Add(tabellaNota)
                riga.Cells.Add(cella)
                tabella.Rows.Add(riga)
            Next
            body.Body = tabella

            DBSys.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Lays out one note in three rows. The icon cell spans all three. Row one holds the note text
    ''' across three columns plus the action cell, row two is a spacer, and row three holds position
    ''' and DDT, an optional deadline and argument, and the author line. Any exception, such as an
    ''' unparsable DATACREAZIONE or a GESTISCINOTE value that is not True or False, makes the whole
    ''' note return Nothing.
    ''' </summary>
    Private Function StampaTabellaNote_Nota(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, Nota As PWKernel.FunzioniCommenti.Nota) As Table
        Try
            Dim tabellaExt As New Table()
            Dim riga As TableRow
            Dim cella As TableCell

            tabellaExt.CellPadding = 0
            tabellaExt.CellSpacing = 0
            tabellaExt.CssClass = "WhiteTable"
            tabellaExt.Width = Unit.Percentage(100)

            riga = New TableRow
            cella = New TableCell
            cella.Width = Unit.Percentage(5)
            cella.RowSpan = 3
            Dim div As New HtmlGenericControl("DIV")
            div.Attributes.Add("class", "NoteSmall")
            cella.HorizontalAlign = HorizontalAlign.Center
            cella.VerticalAlign = VerticalAlign.Middle
            cella.Controls.Add(div)
            riga.Cells.Add(cella)

            cella = New TableCell
            ' The note text is HTML-encoded, so markup typed into a note is shown literally and
            ' not rendered.
            cella.Text = HttpUtility.HtmlEncode(Nota.Nota)
            cella.ColumnSpan = 3
            cella.Width = Unit.Percentage(93)
            riga.Cells.Add(cella)

            'con bottoniera dinamica

            cella = New TableCell
            cella.Text = ""
            cella.Width = Unit.Percentage(2)

            ' Actions are offered only when the GESTISCINOTE parameter exists and parses as True
            ' and the GESTISCINOTE function entry is non-empty and also parses as True. The same
            ' test is repeated in StampaTabellaNote_ToolBar, so change both together.
            Dim Ricerca As Boolean
            If ListaParametri.ContainsKey("GESTISCINOTE") AndAlso Boolean.Parse(ListaParametri.Item("GESTISCINOTE") & "") AndAlso ListaFunzioni.Item("GESTISCINOTE") <> "" Then
                Ricerca = Boolean.Parse(ListaFunzioni.Item("GESTISCINOTE") & "")
            Else
                Ricerca = False
            End If

            If Ricerca Then
                Dim buttonDownload As New HtmlInputButton
                ' Both the button ID and the "MenuAll_" menu ID come from Nota.Chiave, so each
                ' note needs a distinct key for the IDs to stay unique.
                buttonDownload.ID = "Download_" & Nota.Chiave
                buttonDownload.Attributes.Add("class", "ButtonDownload")

                Dim titleButtonDownload As String = ""
                If Language.ContainsKey("azioni") Then
                    titleButtonDownload = Language.Item("azioni")
                Else
                    titleButtonDownload = "azioni"
                End If

                Dim MenuAll As New ControlliGrafici.CascadeMenu(Login, "MenuAll_" & Nota.Chiave, Me.ClientID, True, False, titleButtonDownload, 0)
                Dim Url As String = ""

                'ModificaRiga
                'Parametri fissi 
                Url = "app=" & Request("app")
                Url = Url & "&page=" & 3
                Url = Url & "&azione=" & "modificanotatestata"

                Url = Url & "&chiavenota=" & Nota.Chiave

                ' The modify and delete entries each build their own URL from scratch and differ
                ' only in the azione value, modificanotatestata or eliminanotatestata, plus the
                ' shared chiavenota.
                Me.GeneraUrl(Url, True, True, True, True)

                Dim titleButtonModifica As String = ""
                If Language.ContainsKey("modifica") Then
                    titleButtonModifica = Language.Item("modifica")
                Else
                    titleButtonModifica = "modifica"
                End If

                ' The URL is inserted inside single quotes in the AjaxExecute call, and the target
                ' container comes from the container2 request value, JavaScript-encoded.
                MenuAll.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonModify", titleButtonModifica, ControlliGrafici.CascadeMenu.Direzione.Destra)

                'EliminaRiga
                'Parametri fissi 
                Url = "app=" & Request("app")
                Url = Url & "&page=" & 3
                Url = Url & "&azione=" & "eliminanotatestata"

                Url = Url & "&chiavenota=" & Nota.Chiave

                Me.GeneraUrl(Url, True, True, True, True)


                Dim titleButtonElimina As String = ""
                If Language.ContainsKey("elimina") Then
                    titleButtonElimina = Language.Item("elimina")
                Else
                    titleButtonElimina = "elimina"
                End If

                MenuAll.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonDelete", titleButtonElimina, ControlliGrafici.CascadeMenu.Direzione.Destra)

                MenuAll.LinkToControl(buttonDownload, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
                ' The menu goes into the user control's Controls rather than into the cell; it is
                ' tied to this note only through LinkToControl on the button.
                Controls.Add(MenuAll)
                'bottoniera dinamica
                cella.Controls.Add(buttonDownload)
            Else
                ' Without the rights above, the action cell holds a single space and no menu is
                ' created.
                cella.Text = " "
            End If

            cella.VerticalAlign = VerticalAlign.Top
            cella.HorizontalAlign = HorizontalAlign.Right
            riga.Cells.Add(cella)

            tabellaExt.Rows.Add(riga)


            riga = New TableRow
            cella = New TableCell
            ' The spacer row needs only one cell because the icon cell from row one spans it.
            cella.Text = "&nbsp"
            riga.Cells.Add(cella)
            tabellaExt.Rows.Add(riga)

            riga = New TableRow
            cella = New TableCell
            cella.Width = Unit.Percentage(20)
            cella.Text = ""
            ' Any non-empty position other than "testata" (compared case-insensitively) is shown
            ' with the bottom label. For example, "Testata" gives the header label and "X" gives
            ' the "fondo" label. An empty position adds nothing.
            If Nota.CampiCodice.Item("POSIZIONE") & "" <> "" Then

                If Language.ContainsKey("posizione") Then
                    cella.Text += Language.Item("posizione")
                Else
                    cella.Text += "posizione"
                End If
                cella.Text += ": "
                If CType(Nota.CampiCodice.Item("POSIZIONE").ToString.ToLower(), String) = "testata" Then
                    If Language.ContainsKey("TESTATA") Then
                        cella.Text += Language.Item("TESTATA")
                    Else
                        cella.Text += "testata"
                    End If
                Else
                    If Language.ContainsKey("FONDO") Then
                        cella.Text += Language.Item("FONDO")
                    Else
                        cella.Text += "fondo"
                    End If
                End If
            End If

            ' A Nothing DDT value converts to False. Text that cannot convert to Boolean throws
            ' and drops the whole note.
            If CType(Nota.CampiCodice.Item("DDT"), Boolean) Then
                cella.Text += ", "

                If Language.ContainsKey("riportasuddt") Then
                    cella.Text += Language.Item("riportasuddt")
                Else
                    cella.Text += "riportasuddt"
                End If
            End If

            cella.CssClass = "conversation-info"
            riga.Cells.Add(cella)

            ' The middle info cell is added only when there is a deadline or an argument;
            ' otherwise row three has just two cells.
            If Utility.IsDate(CType(Nota.CampiCodice.Item("DATASCADENZA"), String)) Or Nota.CampiCodice.Item("ARGOMENTONOTA") & "" <> "" Then

                cella = New TableCell
                cella.Width = Unit.Percentage(60)
                cella.Text = ""
                If Utility.IsDate(CType(Nota.CampiCodice.Item("DATASCADENZA"), String)) Then
                    If Language.ContainsKey("scadenza") Then
                        cella.Text += Language.Item("scadenza")
                    Else
                        cella.Text += "scadenza"
                    End If
                    cella.Text += ": "
                    ' The deadline is read as eight digits in yyyyMMdd order and shown as
                    ' dd/MM/yyyy. A value that passes Utility.IsDate but has another shape makes
                    ' ParseExact throw.
                    cella.Text += Date.ParseExact(CType(Nota.CampiCodice.Item("DATASCADENZA"), String), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    If Nota.CampiCodice.Item("ARGOMENTONOTA") & "" <> "" Then
                        cella.Text += ", "
                    End If
                End If
                If Nota.CampiCodice.Item("ARGOMENTONOTA") & "" <> "" Then
                    If Language.ContainsKey("argomento") Then
                        cella.Text += Language.Item("argomento")
                    Else
                        cella.Text += "argomento"
                    End If
                    cella.Text += ": "
                    ' The argument description comes from an_argomentinote through DBData, while
                    ' the user names below come through DBSys.
                    cella.Text &= Utility.GetCodeValue(DBData, "an_argomentinote", Nota.CampiCodice.Item("ARGOMENTONOTA"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                End If
                cella.CssClass = "conversation-info"
                riga.Cells.Add(cella)
            End If


            cella = New TableCell
            ' The visible text shows the last modifier (PWUtente and PWData). The tooltip built
            ' below adds the creator from UTENTECREAZIONE and DATACREAZIONE.
            Dim utenteProprietario As String = CType(Utility.GetCodeValue(DBSys, "an_utenti", Nota.PWUtente, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1), String)
            utenteProprietario &= " - "
            utenteProprietario &= Nota.PWData.ToString("dd/MM/yyyy HH:mm")
            cella.Text = utenteProprietario

            Dim utenteProprietarioNota As String = CType(Utility.GetCodeValue(DBSys, "an_utenti", Nota.CampiCodice.Item("UTENTECREAZIONE"), "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1), String)
            utenteProprietarioNota &= " - "
            ' Date.Parse uses the current culture, and a value it cannot read throws, so the whole
            ' note returns Nothing.
            utenteProprietarioNota &= Date.Parse(CType(Nota.CampiCodice.Item("DATACREAZIONE"), String)).ToString("dd/MM/yyyy HH:mm")

            cella.Font.Italic = True
            cella.HorizontalAlign = HorizontalAlign.Right
            cella.CssClass = "conversation-info"
            If Language.ContainsKey("creatada") Then
                cella.ToolTip = Language.Item("creatada")
            Else
                cella.ToolTip = "creatada"
            End If
            cella.ToolTip += " " & utenteProprietarioNota
            cella.ToolTip += Environment.NewLine
            If Language.ContainsKey("modificadi") Then
                cella.ToolTip += Language.Item("modificadi")
            Else
                cella.ToolTip += "modificadi"
            End If
            cella.ToolTip += " " & utenteProprietario
            riga.Cells.Add(cella)
            tabellaExt.Rows.Add(riga)

            Return tabellaExt
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The toolbar is always added, but it holds the insert button, bound to F2, only when
    ''' AbilitaModifica is Abilitato and the GESTISCINOTE test passes. The button title follows the
    ''' tab value and stays empty for any other tab.
    ''' </summary>
    Private Sub StampaTabellaNote_ToolBar()
        Try
            'Inserisce la bottoniera
            Dim toolBarNote As New ToolBar(Login, "ToolNote", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)

            Dim ButtonTitle As String = ""

            If AbilitaModifica = TelnoVan.TelnoVan.stResult.Abilitato Then
                Dim Ricerca As Boolean

                If ListaParametri.ContainsKey("GESTISCINOTE") AndAlso Boolean.Parse(ListaParametri.Item("GESTISCINOTE") & "") AndAlso ListaFunzioni.Item("GESTISCINOTE") <> "" Then
                    Ricerca = Boolean.Parse(ListaFunzioni.Item("GESTISCINOTE") & "")
                Else
                    Ricerca = False
                End If

                If Ricerca Then
                    'Nuova riga
                    Dim Url As String = "app=" & Request("app")
                    Url = Url & "&page=" & 3
                    Url = Url & "&azione=" & "inseriscinotatestata"
                    Me.GeneraUrl(Url, True, True, True, True)


                    If (Request("tab") & "").Trim() = "note" Then
                        If Language.ContainsKey("inseriscinota") Then
                            ButtonTitle = Language.Item("inseriscinota")
                        Else
                            ButtonTitle = "inseriscinota"
                        End If
                    ElseIf (Request("tab") & "").Trim() = "notecomm" Then
                        If Language.ContainsKey("inseriscinotacommerciale") Then
                            ButtonTitle = Language.Item("inseriscinotacommerciale")
                        Else
                            ButtonTitle = "inseriscinotacommerciale"
                        End If
                    End If


                    toolBarNote.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonAdd", ButtonTitle, KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)

                End If
            End If
            Me.Controls.Add(toolBarNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region


#Region "Tabella Fatturazione Elettronica"

    ''' <summary>
    ''' The header and the body are separate tables inside the scroll table. The body can be Nothing
    ''' when StampaTabellaFatturazioneElettronica_RigheDati fails, in which case only the header is
    ''' shown.
    ''' </summary>
    Private Sub StampaTabellaFatturazioneElettronica(ByRef DBData As Odbc.OdbcConnection)
        Try
            'Dichiara toolbar fatturazione elettronica
            StampaTabellaFatturazioneElettronica_ToolBar()

            'Dichiara la tabella della fatturazione elettronica
            Dim body As New ScrollTable(Login, Me.ClientID, "ScrollFatturazioneElettronica", 100, False, 0, True, True)
            Me.Controls.Add(body)
            body.Header = StampaTabellaFatturazioneElettronica_Header()
            body.Body = StampaTabellaFatturazioneElettronica_RigheDati(DBData)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub StampaTabellaFatturazioneElettronica_ToolBar()
        Try
            Dim titleButtonAggiungi As String = ""
            ' This toolbar is added with function-key handling not activated and no buttons.
            Dim toolBarFatturazioneElettronica As New ToolBar(Login, "ToolFatturazioneElettronica", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Dim ButtonTitle As String = ""
            Me.Controls.Add(toolBarFatturazioneElettronica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The header is a separate table from the data rows, so the columns line up only through
    ''' matching percentages. The seven widths 2+5+26+20+25+20+2 make 100%. Here 26 covers the row
    ''' cells 5+21 for the error code and its description, and 25 covers 5+20 for the notification
    ''' state and its description. Change these together with the widths in
    ''' StampaTabellaFatturazioneElettronica_RigheDati.
    ''' </summary>
    Private Function StampaTabellaFatturazioneElettronica_Header() As Table
        Try
            Dim tabella As New Table(), riga As TableRow, cella As TableHeaderCell

            tabella.Width = Unit.Percentage(100)
            tabella.CellPadding = 0
            tabella.CellSpacing = 0
            tabella.CssClass = "TableGenerica"

            'Stampa riga di intestazione
            riga = New TableRow()
            riga.CssClass = "HeaderRow"

            cella = New TableHeaderCell()
            cella.Width = Unit.Percentage(2)
            cella.Text = "&nbsp;"
            riga.Cells.Add(cella)

            cella = New TableHeaderCell()
            cella.Width = Unit.Percentage(5)
            If Language.ContainsKey("progressivo") Then
                cella.Text = Language.Item("progressivo")
            Else
                cella.Text = "progressivo"
            End If
            riga.Cells.Add(cella)

            cella = New TableHeaderCell()
            cella.Width = Unit.Percentage(26)
            If Language.ContainsKey("errore") Then
                cella.Text = Language.Item("errore")
            Else
                cella.Text = "errore"
            End If
            riga.Cells.Add(cella)

            cella = New TableHeaderCell()
            cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("oraerrore") Then
                cella.Text = Language.Item("oraerrore")
            Else
                cella.Text = "oraerrore"
            End If
            riga.Cells.Add(cella)

            cella = New TableHeaderCell()
            cella.Width = Unit.Percentage(25)
            If Language.ContainsKey("notifica") Then
                cella.Text = Language.Item("notifica")
            Else
                cella.Text = "notifica"
            End If
            riga.Cells.Add(cella)

            cella = New TableHeaderCell()
            cella.Width = Unit.Percentage(20)
            If Language.ContainsKey("oranotifica") Then
                cella.Text = Language.Item("oranotifica")
            Else
                cella.Text = "oranotifica"
            End If
            riga.Cells.Add(cella)

            cella = New TableHeaderCell()
            cella.Width = Unit.Percentage(2)
            cella.Text = "&nbsp;"
            riga.Cells.Add(cella)

            tabella.Rows.Add(riga)

            Return tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
