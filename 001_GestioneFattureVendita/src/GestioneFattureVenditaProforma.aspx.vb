' Builds the notes tab of a proforma invoice card as ASP.NET server controls: a toolbar with an
' optional insert button, then a scrolling table holding one nested table per note attached to the
' invoice header. StampaTabellaNote opens a second ODBC connection for user-name lookups, adds the
' toolbar, picks which kind of note to load from the "tab" request value, fetches the notes for
' the "chiavefattura" key and renders each one through StampaTabellaNote_Nota. Action buttons run
' AjaxExecute with URLs carrying app, page=10, an action name and, where needed, the note key,
' passed through GeneraUrl first, and target the client container named by "container2". Each
' method logs exceptions with Login.Utente and swallows them, so a failure leaves a partial or
' empty tab instead of an error page.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Odbc
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class SchedaFatturaProforma
    Inherits System.Web.UI.UserControl

#Region "Proprietà della classe"

#End Region

    ''' <summary>
    ''' DBData belongs to the caller and is not closed here; it serves note retrieval and argument
    ''' lookups, while the local DBSYS serves only the user-name lookups made for every note.
    ''' </summary>
    Private Sub StampaTabellaNote(ByRef DBData As Odbc.OdbcConnection)
        Dim DBSYS As New Odbc.OdbcConnection
        Dim ScrollTable As ControlliGrafici.ScrollTable
        Dim GridNote As Web.UI.WebControls.Table
        Try
            ' DBSYS is opened on Login.DBString, separate from DBData, because the user table
            ' an_utenti is read through it.
            DBSYS.ConnectionString = Login.DBString
            DBSYS.Open()

            ' The toolbar is added to Controls before the ScrollTable, so it renders above the
            ' list.
            StampaTabellaNote_ToolBar()
            ScrollTable = New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containernote", 95, False, 0, True, True)
            Me.Controls.Add(ScrollTable)

            GridNote = New Web.UI.WebControls.Table
            GridNote.Width = Web.UI.WebControls.Unit.Percentage(100)
            GridNote.CssClass = "PadTable"

            Dim Note As PWKernel.FunzioniCommenti.NoteDaRecuperare
            ' Appending "" turns a missing parameter into an empty string so Trim does not fail;
            ' "note" selects ordinary notes and "notecomm" commercial ones.
            If (Request("tab") & "").Trim = "note" Then
                Note = PWKernel.FunzioniCommenti.NoteDaRecuperare.Note
            ElseIf (Request("tab") & "").Trim = "notecomm" Then
                Note = PWKernel.FunzioniCommenti.NoteDaRecuperare.NoteCommerciali
            Else
                ' Any other tab value passes Nothing, leaving the choice of notes to
                ' RecuperaNoteTestataFatturaProforma.
                Note = Nothing
            End If
            ' CInt throws when chiavefattura is missing or not numeric; the Catch then logs it,
            ' and the toolbar and an empty ScrollTable are already on the page.
            Dim ListaNote As ArrayList = FunzioniFattureProforma.RecuperaNoteTestataFatturaProforma(DBData, CInt(Request("chiavefattura")), PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.SoloDati, Note)

            ' Each note gets its own outer row with a single cell holding the nested card built
            ' for it.
            For Each CurrNota As PWKernel.FunzioniCommenti.Nota In ListaNote
                Dim RigaNota As New Web.UI.WebControls.TableRow
                Dim Cella As New Web.UI.WebControls.TableCell
                Cella.CssClass = "PadCell"
                Cella.Controls.Add(StampaTabellaNote_Nota(DBData, DBSYS, CurrNota))
                RigaNota.Cells.Add(Cella)
                GridNote.Rows.Add(RigaNota)
            Next


            ' Body is set only after every note is rendered, so an exception in the loop leaves
            ' the scroll table without a body.
            ScrollTable.Body = GridNote
            DBSYS.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes DBSYS on the error path, when the exception skipped the Close in the Try
            ' block.
            If DBSYS.State <> ConnectionState.Closed Then
                DBSYS.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds one note card: a first row with an icon spanning three rows, the note text and an
    ''' action cell; a spacer row; an info row with position and DDT flag; an optional row for due
    ''' date and topic; and a right-aligned author cell appended to whichever row is last. Returns
    ''' Nothing after logging on error.
    ''' </summary>
    Private Function StampaTabellaNote_Nota(ByRef DBData As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByVal Nota As PWKernel.FunzioniCommenti.Nota) As Web.UI.WebControls.Table
        Try
            Dim GridNote As New Web.UI.WebControls.Table
            GridNote.CellPadding = 0
            GridNote.CellSpacing = 0
            GridNote.CssClass = "WhiteTable"
            GridNote.Width = Web.UI.WebControls.Unit.Percentage(100)

            Dim RigaNota As New Web.UI.WebControls.TableRow
            Dim Cella As New Web.UI.WebControls.TableCell

            RigaNota = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(5)
            ' RowSpan 3 makes the icon cover the text row, the spacer row and the position row.
            Cella.RowSpan = 3
            Dim IconaCategoria As New HtmlControls.HtmlGenericControl("DIV")

            IconaCategoria.Attributes.Add("class", "NoteSmall")
            Cella.HorizontalAlign = HorizontalAlign.Center
            Cella.VerticalAlign = VerticalAlign.Middle
            Cella.Controls.Add(IconaCategoria)
            RigaNota.Cells.Add(Cella)

            'Valorizzo la cella che contiene il commento
            Cella = New Web.UI.WebControls.TableCell
            ' Encoding makes the note text show literally instead of being parsed as markup.
            Cella.Text = HttpUtility.HtmlEncode(Nota.Nota)
            Cella.ColumnSpan = 3
            Cella.Width = Web.UI.WebControls.Unit.Percentage(93)
            RigaNota.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableCell
            Cella.Text = ""
            Cella.Width = Web.UI.WebControls.Unit.Percentage(2)

            'Creo il bottone download
            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica Then
                Dim ButtonDownload As New HtmlControls.HtmlInputButton
                ' The note key makes the button ID, like the menu ID "MenuAll_" plus key, unique
                ' per note, so each menu attaches to its own button.
                ButtonDownload.ID = "Download_" & Nota.Chiave
                ButtonDownload.Attributes.Add("class", "ButtonDownload")

                Dim TestoMenu As String = ""
                ' Every label follows the same pattern: translated text from Language when
                ' present, otherwise the key itself.
                If Language.ContainsKey("azioni") Then
                    TestoMenu = Language("azioni")
                Else
                    TestoMenu = "azioni"
                End If
                Dim MenuInserisci As New ControlliGrafici.CascadeMenu(Login, "MenuAll_" & Nota.Chiave, Me.ClientID, True, False, TestoMenu, 0)
                Dim Url As String = ""

                'hidden applic e pagina
                Url = "app=" & Request("app")
                Url += "&page=10"

                ' The action name and chiavenota tell the server which operation to run and on
                ' which note.
                Url += "&azione=modificanotatestataproforma"
                Url &= "&chiavenota=" & Nota.Chiave
                GeneraUrl(Url, True, True, True)
                If Language.ContainsKey("modifica") Then
                    TestoMenu = Language("modifica")
                Else
                    TestoMenu = "modifica"
                End If
                ' container2 is JavaScript-string-encoded because it is placed inside a
                ' single-quoted literal of the AjaxExecute call.
                MenuInserisci.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonModify", TestoMenu, ControlliGrafici.CascadeMenu.Direzione.Destra)

                Url = "app=" & Request("app")
                Url += "&page=10"

                Url += "&azione=eliminanotatestataproforma"
                Url &= "&chiavenota=" & Nota.Chiave
                GeneraUrl(Url, True, True, True)
                If Language.ContainsKey("elimina") Then
                    TestoMenu = Language("elimina")
                Else
                    TestoMenu = "elimina"
                End If
                MenuInserisci.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonDelete", TestoMenu, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                ' The menu opens on a left click of the button and unfolds to the right.
                MenuInserisci.LinkToControl(ButtonDownload, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
                ' The menu goes into the user control's Controls, not the cell; only the button
                ' sits inside the table.
                Me.Controls.Add(MenuInserisci)

                Cella.Controls.Add(ButtonDownload)
            Else
                Cella.Text = " "
            End If
            Cella.VerticalAlign = VerticalAlign.Top
            Cella.HorizontalAlign = HorizontalAlign.Right

            RigaNota.Cells.Add(Cella)
            GridNote.Rows.Add(RigaNota)

            'Creo una riga che disegna una linea verticale
            RigaNota = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            ' The non-breaking space keeps the spacer row from collapsing, giving the visual
            ' separator line.
            Cella.Text = "&nbsp"
            RigaNota.Cells.Add(Cella)
            GridNote.Rows.Add(RigaNota)

            'Valorizzo il commento per la posizione
            RigaNota = New Web.UI.WebControls.TableRow
            Cella = New Web.UI.WebControls.TableCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(20)
            Cella.Text = ""

            ' Appending "" treats a missing position as empty; any value other than "testata", in
            ' any case, is shown as fondo.
            If Nota.CampiCodice.Item("POSIZIONE") & "" <> "" Then
                If Language.ContainsKey("posizione") Then
                    Cella.Text &= Language("posizione")
                Else
                    Cella.Text &= "posizione"
                End If
                Cella.Text &= ": "
                If Nota.CampiCodice("POSIZIONE").ToString.ToLower = "testata" Then
                    If Language.ContainsKey("TESTATA") Then
                        Cella.Text &= Language("TESTATA")
                    Else
                        Cella.Text &= "testata"
                    End If
                Else
                    If Language.ContainsKey("FONDO") Then
                        Cella.Text &= Language("FONDO")
                    Else
                        Cella.Text &= "fondo"
                    End If
                End If
            End If
            'Eventuale commento per riporta su ddt
            If Nota.CampiCodice.Item("DDT") Then
                Cella.Text &= ", "
                If Language.ContainsKey("riportasuddt") Then
                    Cella.Text &= Language("riportasuddt")
                Else
                    Cella.Text &= "riportasuddt"
                End If
            End If
            Cella.CssClass = "conversation-info"
            RigaNota.Cells.Add(Cella)

            'Valorizzo il commento per la scadenza e per l'eventuale argomento
            If Utility.IsDate(Nota.CampiCodice.Item("DATASCADENZA")) Or Nota.CampiCodice.Item("ARGOMENTONOTA") & "" <> "" Then
                GridNote.Rows.Add(RigaNota)
                RigaNota = New Web.UI.WebControls.TableRow
                Cella = New Web.UI.WebControls.TableCell
                Cella.Width = Web.UI.WebControls.Unit.Percentage(60)
                Cella.Text = ""
                If Utility.IsDate(Nota.CampiCodice.Item("DATASCADENZA")) Then
                    If Language.ContainsKey("scadenza") Then
                        Cella.Text &= Language("scadenza")
                    Else
                        Cella.Text &= "scadenza"
                    End If
                    Cella.Text &= ": "
                    ' DATASCADENZA is stored as yyyyMMdd and shown as dd/MM/yyyy; ParseExact
                    ' throws if the stored text differs from that pattern.
                    Cella.Text &= Date.ParseExact(Nota.CampiCodice.Item("DATASCADENZA"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    If Nota.CampiCodice.Item("ARGOMENTONOTA") & "" <> "" Then
                        Cella.Text &= ", "
                    End If
                End If
                If Nota.CampiCodice.Item("ARGOMENTONOTA") & "" <> "" Then
                    If Language.ContainsKey("argomento") Then
                        Cella.Text &= Language("argomento")
                    Else
                        Cella.Text &= "argomento"
                    End If
                    Cella.Text &= ": "
                    ' The topic code is resolved through DBData, mapping CODICE to DESCRIZIONE in
                    ' an_argomentinote.
                    Cella.Text &= Utility.GetCodeValue(DBData, "an_argomentinote", Nota.CampiCodice("ARGOMENTONOTA"), "CODICE", "DESCRIZIONE", True, Nothing, "", -1)
                End If
                Cella.CssClass = "conversation-info"
                RigaNota.Cells.Add(Cella)
                GridNote.Rows.Add(RigaNota)
            End If

            'Valorizzo i commenti per la data di inserimento della nota e per l'utente che ha inserito la nota
            Cella = New Web.UI.WebControls.TableCell

            ' PWUtente and PWData describe the last change; the full name is read through DBSys as
            ' NOME and COGNOME joined by a space.
            Dim Nominativo As String = Utility.GetCodeValue(DBSys, "an_utenti", Nota.PWUtente, "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1)
            Nominativo &= " - "
            Nominativo &= Nota.PWData.ToString("dd/MM/yyyy HH:mm")
            Cella.Text = Nominativo

            Dim NominativoCreazione As String = Utility.GetCodeValue(DBSys, "an_utenti", Nota.CampiCodice("UTENTECREAZIONE"), "CODICE", "CONCAT(NOME,' ',COGNOME)", False, Nothing, "", -1)
            NominativoCreazione &= " - "
            ' DATACREAZIONE is parsed with Date.Parse, so its reading depends on the current
            ' culture, unlike the exact format used for the due date.
            NominativoCreazione &= Date.Parse(Nota.CampiCodice.Item("DATACREAZIONE")).ToString("dd/MM/yyyy HH:mm")
            Cella.Font.Italic = True
            Cella.HorizontalAlign = HorizontalAlign.Right
            Cella.CssClass = "conversation-info"
            If Language.ContainsKey("creatada") Then
                ' The tooltip holds two lines, creator with creation time and then last editor
                ' with time, while the visible text shows only the last editor.
                Cella.ToolTip = Language("creatada")
            Else
                Cella.ToolTip = "creatada"
            End If
            Cella.ToolTip &= " " & NominativoCreazione
            Cella.ToolTip &= System.Environment.NewLine
            If Language.ContainsKey("modificadi") Then
                Cella.ToolTip &= Language("modificadi")
            Else
                Cella.ToolTip &= "modificadi"
            End If
            Cella.ToolTip &= " " & Nominativo
            RigaNota.Cells.Add(Cella)
            GridNote.Rows.Add(RigaNota)

            Return GridNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The toolbar is always added, even with no buttons; the insert button needs Modifica mode
    ''' plus GESTISCINOTE set to true both among the parameters and among the functions.
    ''' </summary>
    Private Sub StampaTabellaNote_ToolBar()
        Try
            Dim ToolBar As ControlliGrafici.ToolBar
            ToolBar = New ControlliGrafici.ToolBar(Login, "ToolNote", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.Attiva)

            Dim TestoMenu As String = ""

            Dim GestisciNote As Boolean
            ' AndAlso keeps Boolean.Parse from running on a missing key; a value other than True
            ' or False still throws, and the Catch then skips adding the toolbar.
            If (ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica) AndAlso (ListaParametri.ContainsKey("GESTISCINOTE") AndAlso Boolean.Parse(ListaParametri("GESTISCINOTE") & "")) AndAlso ListaFunzioni("GESTISCINOTE") & "" <> "" Then
                GestisciNote = Boolean.Parse(ListaFunzioni("GESTISCINOTE") & "")
            Else
                GestisciNote = False
            End If

            'Nel caso la gestione delle note sia attiva inserisco il bottone di inserimento
            If GestisciNote Then
                Dim Url As String = "app=" & Request("app")
                Url += "&page=10"
                Url += "&azione=inseriscinotatestataproforma"

                GeneraUrl(Url, True, True, True)
                ' If tab is neither "note" nor "notecomm", TestoMenu stays empty and the button
                ' has no label.
                If (Request("tab") & "").Trim = "note" Then
                    If Language.ContainsKey("inseriscinota") Then
                        TestoMenu = Language("inseriscinota")
                    Else
                        TestoMenu = "inseriscinota"
                    End If
                ElseIf (Request("tab") & "").Trim = "notecomm" Then
                    If Language.ContainsKey("inseriscinotacommerciale") Then
                        TestoMenu = Language("inseriscinotacommerciale")
                    Else
                        TestoMenu = "inseriscinotacommerciale"
                    End If
                End If

                ' The insert action is also bound to the F2 key through the toolbar's keyboard
                ' handling.
                ToolBar.AddButton("AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');", "ButtonAdd", TestoMenu, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)

            End If

            Me.Controls.Add(ToolBar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


End Class
