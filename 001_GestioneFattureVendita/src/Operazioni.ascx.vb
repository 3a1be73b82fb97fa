' Handles a sales invoice's attachments and header notes inside a user control. Every input is
' read from Request values, and saving is handed to FunzioniFattureVendita and
' FunzioniDocumentale. Failures are logged through Utility.LogRecord with Login.Utente. Each
' method then either returns a message code ("" meaning success) or passes an ok_/er_ code to
' VaiSchedaFattura. The note window built by GeneraWindowOperazioniNoteTestata has a confirm
' button that posts azione, chiave, nota and the other field values with confermato=true. Those
' are the names ControllaDatiNotaTestata, InserisciNotaTestata and ModificaNotaTestata read back.
' The shared fields, including Login and Utility used in every Catch, must be set before any of
' these methods run.
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Struttura contente i dati di login
    ''' </summary>
    ''' <remarks></remarks>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin

    ''' <summary>
    ''' Oggetto contenente funzioni di utilità
    ''' </summary>
    ''' <remarks></remarks>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Dizionario per gestione delle etichette nella lingua selezionata
    ''' </summary>
    Private Language As System.Collections.Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Dizionario dei parametri da ricaricare nelle modalità ascx
    ''' </summary>
    Private ListaParametri As Dictionary(Of String, String)

    ''' <summary>
    ''' Oggetto contenente funzioni per la gestione delle fatture di vendita
    ''' </summary>
    ''' <remarks></remarks>
    Private FunzioniFattureVendita As PWKernel.FunzioniFattureVendita

    ''' <summary>
    ''' Funzioni documentale
    ''' </summary>
    ''' <remarks></remarks>
    Private FunzioniDocumentale As PWKernel.FunzioniDocumentale


#Region "Gestione allegati"

    ''' <summary>
    ''' Validates the four required keys and asks FunzioniFattureVendita to update the attachment
    ''' record. Returns "" on success and "er_modificaallegato" on any failure, so callers test the
    ''' returned string rather than catching an exception.
    ''' </summary>
    Private Function ModificaAllegato() As String

        Try
            ' Each key is null-coalesced to "" before Trim, so a missing parameter and a blank one
            ' both fail here without throwing. Descrizione, numero and datadocumento are optional
            ' and are sent as "" when absent.
            If If(Request("chiavefattura"), "").Trim = "" OrElse
                If(Request("chiaveallegato"), "").Trim = "" OrElse
                If(Request("chiavedocumento"), "").Trim = "" OrElse
                If(Request("tipodocumento"), "").Trim = "" Then
                Return "er_modificaallegato"
            End If

            If FunzioniFattureVendita.ModificaAllegato(Request("chiavefattura"), Request("chiaveallegato"), Request("chiavedocumento"),
                                                     If(Request("descrizione"), ""), If(Request("numero"), ""), If(Request("datadocumento"), ""), Request("tipodocumento")) = False Then
                ' A False result is turned into an exception so that the Catch block logs it and
                ' returns the same code as a validation failure.
                Throw New Exception("er_modificaallegato")
            End If
            ' An empty string is the success signal.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_modificaallegato"
        End Try

    End Function

    ''' <summary>
    ''' Deletes one attachment identified by the "chiave" request value, not "chiaveallegato" as in
    ''' the other attachment methods. It always finishes by calling VaiSchedaFattura, with
    ''' "ok_eliminaallegato" on success or "er_eliminaallegato" after logging.
    ''' </summary>
    Private Sub EliminaAllegato()
        Try
            ' The Is Nothing test must come first: OrElse short-circuits, so Trim is never called
            ' on a missing value.
            If Request("chiave") Is Nothing OrElse Request("chiave").Trim = "" Then
                Throw New Exception("er_eliminaallegato")
            End If

            If FunzioniFattureVendita.EliminaAllegato(Request("chiave")) = False Then
                Throw New Exception("er_eliminaallegato")
            End If

            VaiSchedaFattura("ok_eliminaallegato")


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_eliminaallegato")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the attachment, then its document record, and adds a client script that opens
    ''' fileviewer.aspx on the file. How the file path is obtained depends on
    ''' Documento.TipoPercorso. Nothing is returned and failures are only logged, so on error the
    ''' control renders no script and the browser opens nothing.
    ''' </summary>
    Private Sub VisualizzaAllegato()
        Try
            ' CInt throws on non-numeric text in chiaveallegato; that exception reaches the Catch
            ' like the others.
            Dim Allegato As PWKernel.FunzioniFattureVendita.AllegatoFattura = FunzioniFattureVendita.RecuperaAllegato(CInt(Request("chiaveallegato")))
            ' A key of zero or less is taken as not found. The exception texts in this method only
            ' reach the log.
            If Allegato.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAllegato")
            End If

            ' The attachment supplies only the document code; file name, MIME value and storage
            ' kind all come from this second lookup.
            Dim Documento As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDocumentale.ProprietaDocumento(Allegato.CodiceDocumento)
            If Documento.Codice <= 0 Then
                Throw New Exception("er_ProprietaDocumento")
            End If

            ' Four storage kinds are handled. DBase copies the content out of the database into a
            ' new file, and Absolute uses the stored path as is. PWDMS gets a path from the
            ' archive, and Relative joins the stored path to Login.RootPath. Any other value
            ' matches no branch and opens nothing.
            If Documento.TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.DBase Then

                Dim nomefile As String = Documento.File
                ' Example: with File empty, Codice 42 and Mime "pdf", the name becomes "Allegato
                ' 42.pdf". Mime is used here as the extension and below as the mime parameter.
                If (nomefile Is Nothing OrElse nomefile.Trim() = "") Then nomefile = "Allegato " & Documento.Codice & "." & Documento.Mime

                ' The base folder comes from fixed arguments, and each request writes into its own
                ' subfolder so that attachments with the same file name do not share a path. Any
                ' earlier copy there is removed before the database content is written.
                Dim cartellafile As String = IO.Path.Combine(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TwinPath, "GENERIC", "", "", 0, ""), Guid.NewGuid().ToString("N"))
                ' CreateDirectory also creates any missing parent folders of the base path.
                IO.Directory.CreateDirectory(cartellafile)
                Dim percorsofile As String = IO.Path.Combine(cartellafile, nomefile)
                If IO.File.Exists(percorsofile) Then IO.File.Delete(percorsofile)

                ' RecuperaFileFromDatabase writes the document content to percorsofile; a False
                ' result is logged with its own code.
                If FunzioniDocumentale.RecuperaFileFromDatabase(Documento.Codice, percorsofile) = False Then
                    Throw New Exception("er_RecuperaFileFromDatabase")
                End If

                Dim wscript As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ' The path goes through Utility.CryptData before it is placed in the URL, so
                ' fileviewer.aspx receives it in that form. The Mime value is appended unchanged.
                wscript.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(percorsofile) & "&mime=" & Documento.Mime & "');"

                ' The script element is added as a child control so that it is rendered with this
                ' control's output.
                Me.Controls.Add(wscript)

            ElseIf Documento.TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.Absolute Then

                ' An empty stored path opens nothing and raises no error, unlike the DBase and
                ' PWDMS branches.
                If Documento.File <> "" Then
                    Dim wscript As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    wscript.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(Documento.File.ToString().Trim()) & "&mime=" & Documento.Mime & "');"
                    Me.Controls.Add(wscript)
                End If

            ElseIf Documento.TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.PWDMS Then

                Dim percorsofile As String = FunzioniDocumentale.RecuperaFileFromPWArchivio(Documento)
                If percorsofile Is Nothing OrElse percorsofile.Trim() = "" Then
                    ' The document code is appended to the logged text so the failing document can
                    ' be identified.
                    Throw New Exception("er_RecuperaFileFromPWArchivio_" & Documento.Codice)
                End If

                Dim wscript As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                wscript.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(percorsofile) & "&mime=" & Documento.Mime & "');"

                Me.Controls.Add(wscript)

            ElseIf Documento.TipoPercorso = PWKernel.FunzioniDocumentale.TipoPercorso.Relative Then

                If Documento.File <> "" Then
                    ' Paths are joined with a literal backslash. Example: RootPath "D:\Root" and
                    ' File "doc\a.pdf" give "D:\Root\doc\a.pdf".
                    Dim percorsofile As String = Login.RootPath & "\" & Documento.File

                    Dim wscript As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    wscript.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(percorsofile) & "&mime=" & Documento.Mime & "');"
                    Me.Controls.Add(wscript)
                End If

            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region


#Region "Note di testata"

    ''' <summary>
    ''' Builds the window for inserting or editing an invoice header note. It takes its title from
    ''' azione, is filled by GeneraWindowOperazioniNoteTestata_Tabella, and is followed by two
    ''' keyboard managers and two empty containers. The containers get client IDs Me.ClientID &amp;
    ''' "_Container4" and "_Container5". The argument search popup and date picker built in the
    ''' table point to those IDs, so the names must stay in step.
    ''' </summary>
    Private Sub GeneraWindowOperazioniNoteTestata()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windownotetestata", True, Request("container2"))
            ' Only these two azione values set a title. Like every label in this file, the title
            ' falls back to the key text itself when Language has no entry for it.
            If If(Request("azione"), "") = "inseriscinotatestata" Then
                If Language.ContainsKey("inseriscinota") Then
                    Window.Title = Language.Item("inseriscinota")
                Else
                    Window.Title = "inseriscinota"
                End If
            ElseIf If(Request("azione"), "") = "modificanotatestata" Then
                If Language.ContainsKey("modificanota") Then
                    Window.Title = Language.Item("modificanota")
                Else
                    Window.Title = "modificanota"
                End If
            End If
            Window.Width = 900
            Window.Height = 320

            GeneraWindowOperazioniNoteTestata_Tabella(Window)

            ' On close, the window deactivates the key lists registered under the names given to
            ' the two KeyboardManager instances below. The confirm button does the same before
            ' posting.
            Window.OnCloseWindow = "DeActivateActionKeyList('windownotetestata');DeActivateFunctionKeyList('toolwindownotetestata');"

            Me.Controls.Add(Window)

            ' Nothing is cast to a specific type to choose the constructor overload. The two
            ' managers differ only in that type and in their name.
            Dim Manager As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windownotetestata")
            Me.Controls.Add(Manager)

            Dim Manager2 As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindownotetestata")
            Me.Controls.Add(Manager2)

            Dim Container As New HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New HtmlControls.HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the note window in this order: heading, then a row of operator-note fields (argument,
    ''' due date) or user-note fields (position, print-on-invoice flag), then the text area and the
    ''' confirm button. Each field takes its value from the request first, so posted values are
    ''' shown again when the form is rebuilt. Otherwise, when editing, it takes the stored note's
    ''' value.
    ''' </summary>
    Private Sub GeneraWindowOperazioniNoteTestata_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowOperazioniNoteTestata_Tabella_Intestazione(Window)

            Dim Nota As New PWKernel.FunzioniCommenti.Nota
            If If(Request("azione"), "") = "modificanotatestata" Then
                ' For edits the note is loaded by chiavenota. For inserts Nota stays the freshly
                ' constructed instance, whose fields are used only when azione is
                ' "modificanotatestata".
                Nota = FunzioniFattureVendita.RecuperaNotaTestataFatturaVendita(Request("chiavenota"), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Comproprieta)
            End If

            Dim NoteComm As Boolean = False
            ' AndAlso binds tighter than OrElse, so this reads: tab is "notecomm", or the loaded
            ' note exists and its TIPONOTA is NotaOperatore. The operator layout is therefore used
            ' for new notes on the notecomm tab and for editing any stored operator note.
            If If(Request("tab"), "").Trim = "notecomm" OrElse Nota.Chiave > 0 AndAlso Nota.CampiCodice("TIPONOTA") = PWKernel.FunzioniCommenti.TipoNota.NotaOperatore Then
                NoteComm = True
            End If


            Dim Table As New WebControls.Table
            Table.CssClass = "SmallPadTable"
            Table.Width = Unit.Percentage(100)

            Dim TimeRow As New WebControls.TableRow

            Dim TimeCell As New WebControls.TableCell
            TimeCell.CssClass = "PadCell"

            Dim TimeTable As New WebControls.Table
            TimeTable.CssClass = "WhiteTable"
            TimeTable.CellSpacing = 0
            TimeTable.CellPadding = 3
            TimeTable.Width = Unit.Percentage(100)

            Dim TimeTableRow As WebControls.TableRow = Nothing
            Dim TimeTableCell As WebControls.TableCell = Nothing

            If NoteComm Then
                TimeTableRow = New WebControls.TableRow
                TimeTableCell = New WebControls.TableCell
                TimeTableCell.Width = Unit.Percentage(20)
                TimeTableCell.CssClass = "BlueCell"
                TimeTableCell.HorizontalAlign = HorizontalAlign.Center

                If Language.ContainsKey("argomento") Then
                    TimeTableCell.Text = Language.Item("argomento")
                Else
                    TimeTableCell.Text = "argomento"
                End If
                TimeTableRow.Cells.Add(TimeTableCell)

                TimeTableCell = New WebControls.TableCell
                TimeTableCell.Width = Unit.Percentage(30)

                ' The popup's results go to Container4 and Container5 created by the caller. The
                ' confirm script reads Me.ClientID & "_RicercaArgomentoNota_Hidden", so the
                ' control name "RicercaArgomentoNota" must match it.
                Dim RicercaArgomento As New PopUpRicerca.PopupRicerca(Login, "RicercaArgomentoNota", "an_argomentinote", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                RicercaArgomento.Width = Unit.Percentage(90)
                If If(Request("argomentonota"), "").Trim() <> "" Then
                    RicercaArgomento.Value = Request("argomentonota")
                Else
                    If If(Request("azione"), "") = "modificanotatestata" Then
                        RicercaArgomento.Value = Nota.CampiCodice("ARGOMENTONOTA")
                    End If
                End If

                TimeTableCell.Controls.Add(RicercaArgomento)
                TimeTableRow.Cells.Add(TimeTableCell)

                TimeTableCell = New WebControls.TableCell
                TimeTableCell.Width = Unit.Percentage(20)
                TimeTableCell.CssClass = "BlueCell"
                TimeTableCell.HorizontalAlign = HorizontalAlign.Center

                If Language.ContainsKey("datascadenza") Then
                    TimeTableCell.Text = Language.Item("datascadenza")
                Else
                    TimeTableCell.Text = "datascadenza"
                End If
                TimeTableRow.Cells.Add(TimeTableCell)

                TimeTableCell = New WebControls.TableCell
                TimeTableCell.Width = Unit.Percentage(30)

                ' The confirm script reads the picker's _Anno, _Mese and _Giorno fields through
                ' the name "DataScadenza", so renaming the control breaks the post.
                Dim DataScadenza As New SelezionaData.SelezionaData(Login, "DataScadenza", Me.ClientID & "_Container4", False)
                DataScadenza.Width = Unit.Percentage(85)

                ' A posted date is parsed ahead of the stored one so that it survives when the
                ' form is rebuilt.
                If If(Request("datascadenza"), "") <> "" Then
                    DataScadenza.Parse(Request("datascadenza"))
                Else
                    If If(Request("azione"), "") = "modificanotatestata" Then
                        DataScadenza.Parse(Nota.CampiCodice("DATASCADENZA"))
                    End If
                End If

                TimeTableCell.Controls.Add(DataScadenza)
                TimeTableRow.Cells.Add(TimeTableCell)

                TimeTable.Rows.Add(TimeTableRow)
            Else
                TimeTableRow = New WebControls.TableRow

                TimeTableCell = New WebControls.TableCell
                TimeTableCell.HorizontalAlign = HorizontalAlign.Center
                TimeTableCell.Width = Unit.Percentage(80)

                ' The DropDownList ID "DropPosizione" is the one the confirm script reads for the
                ' posizione parameter.
                Dim ComboPosizione As New WebControls.DropDownList
                ComboPosizione.ID = "DropPosizione"
                ComboPosizione.CssClass = "InputRed"
                ComboPosizione.Width = Unit.Percentage(95)

                Dim AddVoce As New WebControls.ListItem
                AddVoce.Value = "TESTATA"
                If Language.ContainsKey("notatestata") Then
                    AddVoce.Text = Language.Item("notatestata")
                Else
                    AddVoce.Text = "notatestata"
                End If

                ComboPosizione.Items.Add(AddVoce)

                AddVoce = New WebControls.ListItem
                AddVoce.Value = "FONDO"
                If Language.ContainsKey("notafondo") Then
                    AddVoce.Text = Language.Item("notafondo")
                Else
                    AddVoce.Text = "notafondo"
                End If

                ComboPosizione.Items.Add(AddVoce)

                ' A new note defaults to "FONDO", and an edit uses the stored POSIZIONE. Only
                ' "TESTATA" and "FONDO" are in the list, so any other value makes SelectedValue
                ' throw. The Catch then logs it, and the table is never added to the window.
                If If(Request("posizione"), "").Trim = "" Then
                    If If(Request("azione"), "") = "modificanotatestata" Then
                        ComboPosizione.SelectedValue = Nota.CampiCodice("POSIZIONE")
                    Else
                        ComboPosizione.SelectedValue = "FONDO"
                    End If
                Else
                    ComboPosizione.SelectedValue = Request("posizione")
                End If

                TimeTableCell.Controls.Add(ComboPosizione)
                TimeTableRow.Cells.Add(TimeTableCell)

                TimeTableCell = New WebControls.TableCell
                TimeTableCell.Width = Unit.Percentage(15)
                If Language.ContainsKey("riportasufattura") Then
                    TimeTableCell.Text = Language.Item("riportasufattura")
                Else
                    TimeTableCell.Text = "riportasufattura"
                End If
                TimeTableRow.Cells.Add(TimeTableCell)

                TimeTableCell = New WebControls.TableCell
                TimeTableCell.Width = Unit.Percentage(5)

                Dim CheckRiportaNotaSuFattura As New HtmlControls.HtmlInputCheckBox
                CheckRiportaNotaSuFattura.ID = "CheckRiportaNotaSuFattura"

                If If(Request("riportanotasufattura"), "").Trim() <> "" Then
                    ' Boolean.Parse accepts "true"/"false" in any case, which matches what
                    ' encodeURIComponent(checkbox.checked) sends. Any other text throws into the
                    ' Catch.
                    CheckRiportaNotaSuFattura.Checked = Boolean.Parse(Request("riportanotasufattura"))
                Else
                    If If(Request("azione"), "") = "modificanotatestata" Then
                        CheckRiportaNotaSuFattura.Checked = Boolean.Parse(Nota.CampiCodice("FATTURA"))
                    End If
                End If

                TimeTableCell.Controls.Add(CheckRiportaNotaSuFattura)
                TimeTableRow.Cells.Add(TimeTableCell)

                TimeTableCell = New WebControls.TableCell
                TimeTableRow.Cells.Add(TimeTableCell)

                TimeTable.Rows.Add(TimeTableRow)
            End If

            ' The spacer row and the rows below span four columns, matching the four cells of the
            ' operator row.
            TimeTableRow = New WebControls.TableRow
            TimeTableCell = New WebControls.TableCell
            TimeTableCell.ColumnSpan = 4
            TimeTableCell.Text = "&nbsp;"

            TimeTableRow.Cells.Add(TimeTableCell)
            TimeTable.Rows.Add(TimeTableRow)

            TimeTableRow = New WebControls.TableRow
            TimeTableRow.VerticalAlign = VerticalAlign.Middle

            TimeTableCell = New WebControls.TableCell
            TimeTableCell.ColumnSpan = 4
            TimeTableCell.Width = Unit.Percentage(100)
            TimeTableCell.HorizontalAlign = HorizontalAlign.Center

            Dim im As New WebControls.TextBox
            im.Width = Unit.Percentage(95)
            Utility.AssegnaAttributiTextNota(im)
            im.ID = "TextNota"
            ' MaxLength limits the whole text; the per-line limit is checked only on the server by
            ' ControllaLunghezzaNota.
            im.MaxLength = 8000
            im.CssClass = "InputRed"
            im.TextMode = TextBoxMode.MultiLine
            im.Rows = 10

            If If(Request("nota"), "").Trim() <> "" Then
                ' The client encodes the text twice, with encodeURIComponent and then escape.
                ' ASP.NET removes one layer when reading the request, and UrlDecode removes the
                ' other. The result passes through Utility.ValidateString with al_Generic before
                ' it is shown.
                im.Text = Utility.ValidateString(Web.HttpUtility.UrlDecode(Request("nota")), TelnoVan.TelnoVan.MatchType.al_Generic)
            Else
                If If(Request("azione"), "") = "modificanotatestata" Then
                    im.Text = Nota.Nota
                End If
            End If

            If NoteComm = False Then
                ' For user notes, typing keeps the print-on-invoice checkbox checked while the
                ' text is non-empty and unchecked once it is cleared. The IDs used in the script
                ' are Me.ClientID & "_" plus the server control IDs TextNota and
                ' CheckRiportaNotaSuFattura.
                im.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextNota').value !=''){$('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked = false}")
            End If

            TimeTableCell.Controls.Add(im)
            TimeTableRow.Cells.Add(TimeTableCell)
            TimeTable.Rows.Add(TimeTableRow)

            TimeTableRow = New WebControls.TableRow

            TimeTableCell = New WebControls.TableCell
            TimeTableCell.HorizontalAlign = HorizontalAlign.Right
            TimeTableCell.ColumnSpan = 4

            Dim ConfermaCommento As New HtmlControls.HtmlInputButton
            ConfermaCommento.ID = "ButtonConfermaCommento"
            ConfermaCommento.Attributes.Add("class", "ButtonBlue")

            If Language.ContainsKey("conferma") Then
                ConfermaCommento.Value = Language.Item("conferma")
            Else
                ConfermaCommento.Value = "conferma"
            End If

            ' Builds the query string the confirm button posts. It sits inside a single-quoted
            ' JavaScript literal, so server values are encoded or validated first. Segments
            ' written as '+ ... +' close the literal to insert live field values at click time.
            Dim strjs As String = "app=" & Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            strjs &= "&page=" & Web.HttpUtility.JavaScriptStringEncode(Request("page"))

            strjs &= "&azione=" & Utility.ValidateString(If(Request("azione"), ""), 5)
            GeneraUrl(strjs, False, True, True)

            ' The same key is sent as both chiave and chiavenota: ModificaNotaTestata reads
            ' "chiave", while the edit window loads the note by "chiavenota".
            strjs &= "&chiave=" & Utility.ValidateString(If(Request("chiavenota"), ""), 5)

            strjs &= "&chiavenota=" & Utility.ValidateString(If(Request("chiavenota"), ""), 5)
            strjs &= "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"

            If NoteComm Then
                ' Operator notes are always posted with riportanotasufattura=false. That also
                ' passes the non-empty check in ControllaDatiNotaTestata, which operator notes
                ' would otherwise fail.
                strjs &= "&riportanotasufattura=false"
                strjs &= "&argomentonota='+ encodeURIComponent($('" & Me.ClientID & "_RicercaArgomentoNota_Hidden').value)+'"
                ' The year, month and day fields are joined after padding to widths 4, 2 and 2.
                ' The result has the yyyyMMdd layout that InserisciNotaTestata and
                ' ModificaNotaTestata parse.
                strjs &= "&datascadenza='+PadLeftNumber($('" & Me.ClientID & "_DataScadenza_Anno').value,4)+PadLeftNumber($('" & Me.ClientID & "_DataScadenza_Mese').value,2)+PadLeftNumber($('" & Me.ClientID & "_DataScadenza_Giorno').value,2) +'"
            Else
                strjs &= "&posizione='+ encodeURIComponent($('" & Me.ClientID & "_DropPosizione').value)+'"
                strjs &= "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked)+'"
            End If

            strjs &= "&confermato=true"

            ' The key lists are deactivated before AjaxExecute posts strjs. Container2 is
            ' JavaScript-encoded because it also sits inside a quoted literal.
            ConfermaCommento.Attributes.Add("onclick", "DeActivateActionKeyList('windownotetestata');DeActivateFunctionKeyList('toolwindownotetestata');AjaxExecute('" & strjs & "','" & Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownotetestata');")
            TimeTableCell.Controls.Add(ConfermaCommento)
            TimeTableRow.Cells.Add(TimeTableCell)
            TimeTable.Rows.Add(TimeTableRow)

            TimeCell.Controls.Add(TimeTable)
            TimeRow.Cells.Add(TimeCell)

            Table.Rows.Add(TimeRow)

            Window.Controls.Add(Table)

            ' Focus goes to the note text area by its client ID.
            Window.AttivaFocus = Me.ClientID & "_TextNota"
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the icon and translated heading row. The table builder calls this first so the heading
    ''' sits above the fields.
    ''' </summary>
    Private Sub GeneraWindowOperazioniNoteTestata_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim TeRow As New WebControls.TableRow
            Dim TeCell As New WebControls.TableCell
            TeCell.Width = Unit.Pixel(60)

            Dim Icona As New HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDivMedium FattureVendita")
            TeCell.Controls.Add(Icona)

            TeRow.Cells.Add(TeCell)

            TeCell = New WebControls.TableCell
            TeCell.CssClass = "BlueCell"
            If Language.ContainsKey("intestazionenotetestata") Then
                TeCell.Text = Language.Item("intestazionenotetestata")
            Else
                TeCell.Text = "intestazionenotetestata"
            End If
            TeRow.Cells.Add(TeCell)

            Table.Rows.Add(TeRow)
            Window.Controls.Add(Table)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Checks each line of the note against MAXCHARNOTEPERLINE, but only on tab "note" and only
    ''' when that parameter is present and non-empty. A line fails when its Length exceeds the
    ''' maximum minus one. With MAXCHARNOTEPERLINE 80, a 79-character line passes and an
    ''' 80-character line returns "at_lunghezzanota".
    ''' </summary>
    Private Function ControllaLunghezzaNota() As String
        Try
            If If(Request("nota"), "") = "" Then
                Return "at_vuotonota"
            End If

            Dim Nota As String = Web.HttpUtility.UrlDecode(Request("nota"))

            If ListaParametri.ContainsKey("MAXCHARNOTEPERLINE") AndAlso ListaParametri.Item("MAXCHARNOTEPERLINE") <> "" AndAlso If(Request("tab"), "").Trim = "note" Then
                ' A non-numeric parameter makes Integer.Parse throw, and the Catch returns
                ' "er_ControllaDatiNotaRighe".
                Dim MaxNoteCharPerLine As Integer = Integer.Parse(ListaParametri.Item("MAXCHARNOTEPERLINE"))

                ' If CRLF appears anywhere in the text, the split uses CRLF only, so a bare LF
                ' elsewhere does not start a new line for counting. The LF split is used only when
                ' no CRLF is present.
                If Nota.Contains(Environment.NewLine) Then
                    Dim ListaNote As String() = Nota.Split(New String() {Environment.NewLine}, StringSplitOptions.None)

                    For Each Nt As String In ListaNote
                        If Nt.Length > (MaxNoteCharPerLine - 1) Then
                            Return "at_lunghezzanota"
                        End If
                    Next
                ElseIf Nota.Contains(Convert.ToChar(10)) Then
                    Dim ListaNote As String() = Nota.Split(Convert.ToChar(10))
                    For Each Nt As String In ListaNote
                        If Nt.Length > (MaxNoteCharPerLine - 1) Then
                            Return "at_lunghezzanota"
                        End If
                    Next
                Else
                    If Nota.ToString().Length > (MaxNoteCharPerLine - 1) Then
                        Return "at_lunghezzanota"
                    End If
                End If

            End If

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiNotaRighe"
        End Try
    End Function

    ''' <summary>
    ''' Validates a posted header note and returns the first failing message code, or "" when all
    ''' checks pass. The order is posizione (tab "note" only), nota, riportanotasufattura, then line
    ''' lengths.
    ''' </summary>
    Private Function ControllaDatiNotaTestata() As String

        Try
            If If(Request("tab"), "").Trim = "note" Then
                If If(Request("posizione"), "").Trim() = "" Then
                    Return "at_vuotoposizione"
                End If
            End If

            If If(Request("nota"), "").Trim() = "" Then
                Return "at_vuotonota"
            ElseIf If(Request("riportanotasufattura"), "").Trim() = "" Then
                Return "at_vuotoriportanotasufattura"
            End If

            ' The emptiness test inside ControllaLunghezzaNota has already been passed here, so on
            ' this path it contributes only the length rule or its error code.
            Dim Ct As String = ControllaLunghezzaNota()
            If If(Ct, "").Trim() <> "" Then
                Return Ct
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaVuotoCommento"
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new header note for chiavefattura and passes an ok_/er_ code to VaiSchedaFattura.
    ''' The notecomm tab gives NotaOperatore and any other tab NotaUtente. The due date is sent as a
    ''' yyyyMMdd integer, or 0 when the posted value fails Utility.IsDate.
    ''' </summary>
    Private Sub InserisciNotaTestata()
        Try
            Dim argomento As String = If(Request("argomentonota"), "")
            Dim DataScadenza As Integer = 0
            If Utility.IsDate(If(Request("datascadenza"), "")) Then
                ' ParseExact needs exactly eight digits in yyyyMMdd order. Formatting the result
                ' back with the same pattern gives the same digits, which are then stored as an
                ' Integer.
                DataScadenza = Integer.Parse(DateTime.ParseExact(Request("datascadenza"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"))
            End If

            Dim riportanotasufattura As Boolean = False
            If If(Request("riportanotasufattura"), "").Trim() <> "" Then
                riportanotasufattura = Boolean.Parse(Request("riportanotasufattura"))
            End If

            Dim tiponota As PWKernel.FunzioniCommenti.TipoNota = PWKernel.FunzioniCommenti.TipoNota.NotaUtente
            Dim statonota As Boolean = PWKernel.FunzioniCommenti.StatoNota.Aperta

            If If(Request("tab"), "").Trim = "notecomm" Then
                tiponota = PWKernel.FunzioniCommenti.TipoNota.NotaOperatore
                statonota = PWKernel.FunzioniCommenti.StatoNota.Aperta
            End If

            Dim Posizione As String = ""

            If If(Request("posizione"), "").Trim() <> "" Then
                Posizione = Request("posizione")
            End If

            ' The note text is URL-decoded here as well, matching the double encoding applied by
            ' the confirm script.
            If FunzioniFattureVendita.InserisciNotaTestataFatturaVendita(Request("chiavefattura"), Web.HttpUtility.UrlDecode(Request("nota")), Posizione, riportanotasufattura, argomento, DataScadenza, tiponota, PWKernel.FunzioniCommenti.StatoNota.Aperta, Login.Utente) = False Then
                Throw New Exception("er_InserisciNotaTestataOrdineVendita")
            End If

            VaiSchedaFattura("ok_inseriscinotatestata")

        Catch ex As Exception
            VaiSchedaFattura("er_inseriscinotatestata")
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the note identified by "chiave", which the confirm script fills with the chiavenota
    ''' value. It reads the other fields exactly as InserisciNotaTestata does, and no note type is
    ''' passed to this call.
    ''' </summary>
    Private Sub ModificaNotaTestata()
        Try
            Dim argomento As String = If(Request("argomentonota"), "")
            Dim DataScadenza As Integer = 0
            If Utility.IsDate(If(Request("datascadenza"), "")) Then
                DataScadenza = Integer.Parse(DateTime.ParseExact(Request("datascadenza"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("yyyyMMdd"))
            End If

            Dim riportanotasufattura As Boolean = False
            If If(Request("riportanotasufattura"), "").Trim() <> "" Then
                riportanotasufattura = Boolean.Parse(Request("riportanotasufattura"))
            End If

            Dim statonota As Boolean = PWKernel.FunzioniCommenti.StatoNota.Aperta

            If If(Request("tab"), "").Trim = "notecomm" Then
                statonota = PWKernel.FunzioniCommenti.StatoNota.Aperta
            End If

            Dim Posizione As String = ""

            If If(Request("posizione"), "").Trim() <> "" Then
                Posizione = Request("posizione")
            End If

            ' The position stays "" when none is posted, as on the operator form, and is passed
            ' that way to the update.
            If FunzioniFattureVendita.ModificaNotaTestataFatturaVendita(Request("chiave"), Web.HttpUtility.UrlDecode(Request("nota")), Posizione, riportanotasufattura, argomento, DataScadenza, PWKernel.FunzioniCommenti.StatoNota.Aperta) = False Then
                Throw New Exception("er_ModificaNotaTestataFatturaVendita")
            End If

            VaiSchedaFattura("ok_modificanotatestata")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_modificanotatestata")
        End Try
    End Sub

#End Region

End Class
