' Builds the parts of the row-notes window, used for both invoice rows and in-transit invoice
' rows. Request("azione") decides everything: the intransito forms read the RigaFatturaInTransito
' argument, the plain forms read RigaFattura, and the visualizza, gestisci and modifica variants
' decide which buttons appear. A summary strip shows product, quantity and creation date, a list
' shows the existing notes, and an entry area holds a note box, a checkbox bound to the
' RIPORTASUFATTURA code field, and an add or modify button. Every button switches off the
' windownoteriga key lists and posts through AjaxExecute into container2. The
' NumeroDecimaliQuantita field sets how many decimals the quantity shows.
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports System.IO
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel
Imports PWKernel.FunzioniCommenti
Imports PWKernel.PWKernel

Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web

Partial Class OperazioniFatture
    Inherits System.Web.UI.UserControl


#Region "Variabili"
    'Dictionary con il testo dell'interfaccia
    Dim NumeroDecimaliQuantita As Integer

#End Region

#Region "Tabelle della Window Note per fatture in transito e per righe fattura"

    ''' <summary>
    ''' La funzione carica la Tabella solo il tipo di prodotto e l'Intestazione: Descrizione
    ''' </summary>
    Private Sub GeneraWindowNoteRiga_Tabella_Intestazione_DatiRiga(ByRef CellPrincipale As TableCell, ByVal RigaFattura As RigaFattura, ByVal RigaFatturaInTransito As RigaFatturaInTransito)
        ' Adds a two-row summary to CellPrincipale. When azione matches neither group, the
        ' defaults stand: an Articolo type with empty strings, so the product cell reads just " -
        ' " and the quantity and date cells stay empty.
        Try
            Dim TableIntestazione As New Table
            Dim Row As TableRow
            Dim CellRiga As TableCell
            Dim CellDescrizioneRiga As TableCell
            Dim TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo = TipoRigaCicloAttivo.Articolo
            Dim Prodotto As String = ""
            Dim DescrizioneProdotto As String = ""

            'In base ad azione assegno il tipo di riga.
            Select Case Request("azione")
                Case "visualizzanoterigaintransito", "gestiscinoterigaintransito", "modificanotarigaintransito"
                    TipoRiga = RigaFatturaInTransito.TipoRiga
                    Prodotto = RigaFatturaInTransito.Prodotto
                    DescrizioneProdotto = RigaFatturaInTransito.DescrizioneProdotto
                Case "visualizzanoteriga", "gestiscinoteriga", "modificanotariga"
                    TipoRiga = RigaFattura.TipoRiga
                    Prodotto = RigaFattura.Prodotto
                    DescrizioneProdotto = RigaFattura.DescrizioneProdotto
            End Select
            'Imposta lo style della tabella
            TableIntestazione.CssClass = "WhiteTable"
            TableIntestazione.Width = Unit.Percentage(100)
            TableIntestazione.CellPadding = 3
            TableIntestazione.CellSpacing = 0

            'Imposta il Form 
            Row = New TableRow

            'COLONNA con titolo Descrizione E RIGA DESCRIZIONE  
            'Imposta attributi colonna
            CellRiga = New TableCell
            CellRiga.CssClass = "BlueCell"
            CellRiga.Width = Unit.Percentage(15)

            If Language.ContainsKey("prodotto") Then
                CellRiga.Text = Language("prodotto")
            Else
                CellRiga.Text = "prodotto"
            End If
            Row.Cells.Add(CellRiga)

            CellDescrizioneRiga = New TableCell
            ' The description spans four columns, matching the four cells that follow the label in
            ' the second row.
            CellDescrizioneRiga.ColumnSpan = 4
            ' Allegato and Articolo rows show code and description; for example, code A1 with
            ' description Bolt gives "A1 - Bolt". The Comment To SpeseFull range relies on the
            ' enum's numeric order, and those rows show only the description. Types outside both
            ' cases leave the cell empty.
            Select Case TipoRiga
                Case TipoRigaCicloAttivo.Allegato, TipoRigaCicloAttivo.Articolo
                    CellDescrizioneRiga.Text = Prodotto & " - " & DescrizioneProdotto
                Case TipoRigaCicloAttivo.Comment To TipoRigaCicloAttivo.SpeseFull
                    CellDescrizioneRiga.Text = DescrizioneProdotto

            End Select

            Row.Cells.Add(CellDescrizioneRiga)
            TableIntestazione.Rows.Add(Row)

            'COLONNA QUANTITA: ha testo nella cella Seconda riga Valore di quantita' nella colonna successiva 
            'Imposta attributi colonna
            Row = New TableRow

            'Prima Cella: con Quantita
            CellRiga = New TableCell
            CellRiga.Width = Unit.Percentage(15)
            CellRiga.CssClass = "BlueCell"
            If Language.ContainsKey("quantita") Then
                CellRiga.Text = Language("quantita")
            Else
                CellRiga.Text = "quantita"

            End If
            Row.Cells.Add(CellRiga)

            'Seconda Cella: con quantita  
            CellDescrizioneRiga = New TableCell
            CellDescrizioneRiga.Width = Unit.Percentage(53)

            Select Case Request("azione")
                Case "visualizzanoterigaintransito", "gestiscinoterigaintransito", "modificanotarigaintransito"
                    ' The format is N followed by the decimal count. With 2 decimals, 1234.5
                    ' becomes 1,234.50 under an English culture; the separators follow the current
                    ' culture.
                    CellDescrizioneRiga.Text = RigaFatturaInTransito.Quantita.ToString("N" & NumeroDecimaliQuantita)

                Case "visualizzanoteriga", "gestiscinoteriga", "modificanotariga"
                    CellDescrizioneRiga.Text = RigaFattura.Quantita.ToString("N" & NumeroDecimaliQuantita)

            End Select
            Row.Cells.Add(CellDescrizioneRiga)

            'Terza Cella  
            CellDescrizioneRiga = New TableCell
            CellDescrizioneRiga.Width = Unit.Percentage(2)
            CellDescrizioneRiga.Text = "&nbsp;"
            Row.Cells.Add(CellDescrizioneRiga)

            'Cella 4 con Titolo
            CellRiga = New TableCell
            CellRiga.CssClass = "BlueCell"
            CellRiga.Width = Unit.Percentage(15)
            If Language.ContainsKey("datacreazione") Then
                CellRiga.Text = Language("datacreazione")
            Else
                CellRiga.Text = "datacreazione"
            End If
            Row.Cells.Add(CellRiga)

            'Cella 5 con Data  
            CellDescrizioneRiga = New TableCell
            CellDescrizioneRiga.Width = Unit.Percentage(15)
            Select Case Request("azione")
                Case "visualizzanoterigaintransito", "gestiscinoterigaintransito", "modificanotarigaintransito"
                    ' A creation date of 0 means no date is recorded, and the cell stays blank.
                    ' Otherwise the yyyyMMdd number is parsed as text and shown as dd/MM/yyyy; an
                    ' invalid value throws.
                    If RigaFatturaInTransito.DataCreazione <> 0 Then
                        CellDescrizioneRiga.Text = Date.ParseExact(RigaFatturaInTransito.DataCreazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
                Case "visualizzanoteriga", "gestiscinoteriga", "modificanotariga"
                    If RigaFattura.DataCreazione <> 0 Then
                        CellDescrizioneRiga.Text = Date.ParseExact(RigaFattura.DataCreazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                    End If
            End Select
            Row.Cells.Add(CellDescrizioneRiga)

            TableIntestazione.Rows.Add(Row)

            ' The summary is attached only after every cell is built, so any exception above
            ' leaves CellPrincipale untouched.
            CellPrincipale.Controls.Add(TableIntestazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Disegna l'Header della tabella Note di riga con 3 celle: Descrizione, RiportaSuFattura,emptycell
    ''' </summary>
    Private Function GeneraWindowNoteRiga_Tabella_Header() As Table
        ' Builds the heading of the notes list: the note caption, the R.F. column and a blank
        ' column over the action buttons. The 90/4/6 percent widths match the data rows. It
        ' returns Nothing after logging on failure.
        Try
            Dim Table_Header As New Table
            Dim Row_Header As TableRow
            Dim TableCell_header As TableCell
            'Imposta lo style della tabella

            Table_Header.CssClass = "HeaderTable"
            Table_Header.Width = Unit.Percentage(100)
            Table_Header.CellSpacing = 0
            Table_Header.CellSpacing = 0
            'Imposta le header
            Row_Header = New TableRow
            Row_Header.CssClass = "HeaderRow"
            TableCell_header = New TableCell
            TableCell_header.Width = Unit.Percentage(90)
            TableCell_header.ColumnSpan = 5
            If Language.ContainsKey("noteriga") Then
                TableCell_header.Text = Language("noteriga")
            Else
                TableCell_header.Text = "noteriga"
            End If
            Row_Header.Cells.Add(TableCell_header)

            TableCell_header = New TableCell
            TableCell_header.Width = Unit.Percentage(4)
            TableCell_header.Text = "R.F."
            Row_Header.Cells.Add(TableCell_header)

            TableCell_header = New TableCell
            TableCell_header.Width = Unit.Percentage(6)
            TableCell_header.Text = ""
            Row_Header.Cells.Add(TableCell_header)
            Table_Header.Rows.Add(Row_Header)
            Return Table_Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the existing notes of the selected row. Each note gets its text, a tick or cross for
    ''' the RIPORTASUFATTURA flag, and edit and delete buttons where allowed. No return type is
    ''' declared, so the table is returned as Object, and Nothing is returned after logging on any
    ''' error.
    ''' </summary>
    Private Function GeneraWindowNoteRiga_Tabella_Dati(ByVal RigaFattura As RigaFattura, ByVal RigaFatturaInTransito As RigaFatturaInTransito)
        Try
            Dim Table_dati As New Table
            Dim Row_dati As TableRow
            Dim Celle As TableCell
            Table_dati.CssClass = "CoolGrid"
            Table_dati.Width = Unit.Percentage(100)
            Table_dati.CellPadding = 0
            Table_dati.CellSpacing = 0
            Dim ListaNote As ArrayList = Nothing
            ' When azione matches neither group, ListaNote stays Nothing, the loop below throws,
            ' and the method ends in the logged Nothing return.
            Select Case Request("azione")
                Case "visualizzanoterigaintransito", "gestiscinoterigaintransito", "modificanotarigaintransito"
                    ListaNote = RigaFatturaInTransito.ListaNote
                Case "visualizzanoteriga", "gestiscinoteriga", "modificanotariga"
                    ListaNote = RigaFattura.ListaNote
            End Select

            For Each Nota As Nota In ListaNote
                ' A note is skipped only when it is being edited: in modificanotariga or
                ' modificanotarigaintransito, the note whose Chiave equals chiavenota is left out
                ' because the entry box shows it instead. OrElse short-circuits, so chiavenota is
                ' parsed only in those two forms. There it must be a valid integer, or the whole
                ' list fails.
                If Not (Request("azione") = "modificanotariga" OrElse Request("azione") = "modificanotarigaintransito") OrElse Not Nota.Chiave = Integer.Parse(Request("chiavenota")) Then
                    Row_dati = New TableRow

                    Celle = New TableCell
                    Celle.Width = Unit.Percentage(90)
                    Celle.Text = Nota.Nota
                    Row_dati.Cells.Add(Celle)

                    Celle = New TableCell
                    Celle.Width = Unit.Percentage(4)
                    Celle.HorizontalAlign = HorizontalAlign.Center
                    ' A blank or missing code value gives an empty cell. True or False in any
                    ' letter case gives a tick or a cross. Any other text makes Boolean.Parse
                    ' throw, and the whole list fails.
                    If (Nota.CampiCodice("RIPORTASUFATTURA") & "").Trim <> "" Then
                        Dim DivCheck As HtmlGenericControl = New HtmlGenericControl("DIV")

                        If Boolean.Parse(Nota.CampiCodice("RIPORTASUFATTURA")) Then
                            DivCheck.Attributes.Add("class", "ButtonTick")
                        Else
                            DivCheck.Attributes.Add("class", "ButtonClose")
                        End If
                        Celle.Controls.Add(DivCheck)
                    Else
                        Celle.Text = ""
                    End If
                    Row_dati.Cells.Add(Celle)

                    Celle = New TableCell
                    Celle.Width = Unit.Percentage(6)
                    Celle.HorizontalAlign = HorizontalAlign.Center
                    ' Edit and delete buttons appear for every azione except the two view forms
                    ' and the two modify forms. Only gestiscinoterigaintransito and
                    ' gestiscinoteriga append a target azione. Each pairs with its own GeneraUrl
                    ' flags: True, True, False for in-transit rows and True, False, True for
                    ' invoice rows, the same pairing the entry buttons use.
                    If Request("azione") <> "modificanotariga" AndAlso Request("azione") <> "visualizzanoteriga" AndAlso Request("azione") <> "modificanotarigaintransito" AndAlso Request("azione") <> "visualizzanoterigaintransito" Then
                        Dim BtnModifyNota As HtmlInputButton = New HtmlInputButton()
                        BtnModifyNota.Attributes.Add("class", "ButtonModify")
                        Dim Url As String = "app=" + HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url += "&page=" + HttpUtility.JavaScriptStringEncode(Request("page"))
                        If Request("azione") = "gestiscinoterigaintransito" Then
                            Url += "&azione=modificanotarigaintransito"
                            GeneraUrl(Url, True, True, False)
                        ElseIf Request("azione") = "gestiscinoteriga" Then
                            Url += "&azione=modificanotariga"
                            GeneraUrl(Url, True, False, True)
                        End If
                        Url += "&chiaveriga=" + HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
                        Url += "&chiavenota=" + Nota.Chiave
                        ' Editing reloads the window in the matching modify form with this note's
                        ' key. That form hides the note from this list and preloads it into the
                        ' entry box.
                        BtnModifyNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');AjaxExecute('" & Url & "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
                        Celle.Controls.Add(BtnModifyNota)

                        Dim BtnDeleteNota As HtmlInputButton = New HtmlInputButton()
                        BtnDeleteNota.Attributes.Add("class", "ButtonDelete")
                        Url = "app=" + HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url += "&page=" + HttpUtility.JavaScriptStringEncode(Request("page"))
                        If Request("azione") = "gestiscinoterigaintransito" Then
                            ' Delete posts eliminanotarigaintransito or eliminanotariga with the
                            ' row and note keys. No confirmation step is built here.
                            Url += "&azione=eliminanotarigaintransito"
                            GeneraUrl(Url, True, True, False)
                        ElseIf Request("azione") = "gestiscinoteriga" Then
                            Url += "&azione=eliminanotariga"
                            GeneraUrl(Url, True, False, True)
                        End If
                        Url += "&chiaveriga=" + HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
                        Url += "&chiavenota=" + Nota.Chiave
                        BtnDeleteNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
                        Celle.Controls.Add(BtnDeleteNota)
                    End If
                    Row_dati.Cells.Add(Celle)
                    Table_dati.Rows.Add(Row_dati)
                End If
            Next
            Return Table_dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stacks the entry heading and the entry row as two rows of one full-width outer table.
    ''' </summary>
    Private Function GeneraWindowNoteRiga_Tabella_Inserisci() As Table
        Try
            Dim tableFooter As New Table
            Dim rowFooter As TableRow
            Dim CellFooter As TableCell

            tableFooter.Width = Unit.Percentage(100)
            tableFooter.CellPadding = 0
            tableFooter.CellSpacing = 0
            rowFooter = New TableRow
            CellFooter = New TableCell
            CellFooter.Controls.Add(GeneraWindowNoteRiga_Tabella_Inserisci_Header())
            rowFooter.Cells.Add(CellFooter)
            tableFooter.Rows.Add(rowFooter)

            rowFooter = New TableRow
            CellFooter = New TableCell
            CellFooter.Controls.Add(GeneraWindowNoteRiga_Tabella_Inserisci_Dati())

            rowFooter.Cells.Add(CellFooter)
            tableFooter.Rows.Add(rowFooter)
            Return tableFooter
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The entry heading uses the same 90/4/6 split as the list, so the note box sits under the
    ''' note column and the checkbox under R.F.
    ''' </summary>
    Private Function GeneraWindowNoteRiga_Tabella_Inserisci_Header() As Table
        Try
            Dim Table_Header As New Table
            Dim Row_Header As TableRow
            Dim TableCell_header As TableHeaderCell
            'Imposta lo style della tabella

            Table_Header.CssClass = "HeaderTable"
            Table_Header.Width = Unit.Percentage(100)
            Table_Header.CellPadding = 0
            Table_Header.CellSpacing = 0
            'Imposta le header
            Row_Header = New TableRow
            Row_Header.CssClass = "HeaderRow"
            TableCell_header = New TableHeaderCell
            TableCell_header.Width = Unit.Percentage(90)
            If Language.ContainsKey("nota") Then
                TableCell_header.Text = Language("nota")
            Else
                TableCell_header.Text = "nota"
            End If
            Row_Header.Cells.Add(TableCell_header)

            TableCell_header = New TableHeaderCell
            TableCell_header.Width = Unit.Percentage(4)
            TableCell_header.Text = "R.F."
            Row_Header.Cells.Add(TableCell_header)

            TableCell_header = New TableHeaderCell
            TableCell_header.Width = Unit.Percentage(6)

            TableCell_header.Text = ""

            Row_Header.Cells.Add(TableCell_header)
            Table_Header.Rows.Add(Row_Header)
            Return Table_Header
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the entry row: a note box, a checkbox and one action button chosen by azione. In the
    ''' two modify forms, the stored note is fetched in text mode by chiavenota, from the in-transit
    ''' or the invoice-row store. In every other case the new, empty Nota is used.
    ''' </summary>
    Private Function GeneraWindowNoteRiga_Tabella_Inserisci_Dati() As Table
        Try
            Dim Table_Dati As New Table
            Dim Row_Dati As TableRow
            Dim CellDati As TableCell
            Dim Nota As New Nota
            Table_Dati.CssClass = "InTable"
            Table_Dati.Width = Unit.Percentage(100)
            Table_Dati.CellPadding = 0
            Table_Dati.CellSpacing = 0

            If (Request("chiavenota") & "").Trim <> "" Then
                If Request("azione") = "modificanotarigaintransito" Then
                    Nota = FunzioniFattureVendita.RecuperaNotaRigaInTransito(CInt(Request("chiavenota")), ModalitaRestituzioneNota.Testo)
                ElseIf Request("azione") = "modificanotariga" Then
                    Nota = FunzioniFattureVendita.RecuperaNotaRigaFattura(CInt(Request("chiavenota")), ModalitaRestituzioneNota.Testo)
                End If
            End If
            Row_Dati = New TableRow
            CellDati = New TableCell
            CellDati.Width = Unit.Percentage(90)
            Dim TextNota As New TextBox
            TextNota.ID = "TextNota"
            TextNota.MaxLength = 8000
            TextNota.CssClass = "WhiteTable"
            TextNota.Width = Unit.Percentage(98)
            TextNota.TextMode = TextBoxMode.MultiLine
            TextNota.Rows = 4
            Utility.AssegnaAttributiTextNota(TextNota)

            ' Posted values take precedence over stored ones. A non-blank nota from the request is
            ' shown; the stored text is used only when nota is blank and chiavenota is present.
            ' The checkbox below follows the same order, so typed input survives when the window
            ' is rebuilt from a post carrying it.
            If (Request("nota") & "").Trim <> "" Then
                ' UrlDecode removes the extra layer the buttons add with escape() around
                ' encodeURIComponent, after ASP.NET has already decoded one layer when reading
                ' Request. The decoded text is then validated as a string.
                TextNota.Text = Utility.ValidateString(System.Web.HttpUtility.UrlDecode(Request("nota")), TelnoVan.TelnoVan.MatchType.stringa)

            ElseIf Not (Request("chiavenota") & "").Trim = "" Then
                TextNota.Text = Nota.Nota
            End If
            ' On each key release, the checkbox is ticked when the box has text and cleared when
            ' it is empty. This overrides a manual choice as soon as the user types again.
            TextNota.Attributes.Add("onkeyup", "if ($('" & Me.ClientID & "_TextNota').value !=''){$('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked = true ;}else{$('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked = false}")
            CellDati.Controls.Add(TextNota)
            Row_Dati.Cells.Add(CellDati)

            CellDati = New TableCell
            CellDati.Width = Unit.Percentage(4)
            CellDati.HorizontalAlign = HorizontalAlign.Center
            Dim chkRiporta As New HtmlInputCheckBox
            chkRiporta.ID = "CheckRiportaNotaSuFattura"
            If (Request("riportanotasufattura") & "").Trim <> "" Then
                ' Boolean.Parse accepts the true or false text the buttons send from the
                ' checkbox's checked property. Any other non-blank value throws, and the entry row
                ' becomes Nothing.
                chkRiporta.Checked = Boolean.Parse(Request("riportanotasufattura"))
            ElseIf Not (Request("chiavenota") & "").Trim = "" Then
                ' For a stored note, the box is ticked only when the code field is non-blank and
                ' converts to True.
                chkRiporta.Checked = (Nota.CampiCodice("RIPORTASUFATTURA") & "").Trim <> "" AndAlso CBool(Nota.CampiCodice("RIPORTASUFATTURA"))
            End If

            CellDati.Controls.Add(chkRiporta)
            Row_Dati.Cells.Add(CellDati)

            'Cell Tre cell per Modifica o inserimento della nota nella riga                   
            CellDati = New TableCell
            CellDati.Width = Unit.Percentage(6)
            CellDati.HorizontalAlign = HorizontalAlign.Center
            ' One button is built for each of the four supported forms, and none otherwise. The
            ' modify forms keep the current azione, add confermato=true and resend chiavenota. The
            ' add forms switch to inseriscinotariga or inseriscinotarigaintransito and send no
            ' note key.
            If Request("azione") = "modificanotariga" Then
                Dim btnModificaNota As HtmlInputButton = New HtmlInputButton()
                btnModificaNota.Attributes.Add("class", "ButtonModify")
                Dim Url As String = "app=" + HttpUtility.JavaScriptStringEncode(Request("app"))
                Url += "&page=" + HttpUtility.JavaScriptStringEncode(Request("page"))
                Url += "&azione=" + HttpUtility.JavaScriptStringEncode(Request("azione"))
                Url += "&confermato=true"
                GeneraUrl(Url, True, False, True)
                Url += "&chiaveriga=" + HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
                Url += "&chiavenota=" + HttpUtility.JavaScriptStringEncode(Request("chiavenota"))
                ' The nota and riportanotasufattura fragments close and reopen the JavaScript
                ' literal, so the current box text and checked state are read at click time. The
                ' text gets the double encoding that the nota reading above reverses.
                Url += "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
                Url += "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked)+'"
                btnModificaNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');AjaxExecute('" & Url & "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
                CellDati.Controls.Add(btnModificaNota)
            ElseIf Request("azione") = "gestiscinoteriga" Then
                Dim BtnInserisciNota As HtmlInputButton = New HtmlInputButton()
                BtnInserisciNota.Attributes.Add("class", "ButtonAdd")
                Dim Url As String = "app=" + HttpUtility.JavaScriptStringEncode(Request("app"))
                Url += "&page=" + HttpUtility.JavaScriptStringEncode(Request("page"))
                Url += "&azione=inseriscinotariga"
                GeneraUrl(Url, True, False, True)
                Url += "&chiaveriga=" + HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
                Url += "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
                Url += "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked)+'"
                BtnInserisciNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');AjaxExecute('" & Url & "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
                CellDati.Controls.Add(BtnInserisciNota)
            ElseIf Request("azione") = "modificanotarigaintransito" Then
                Dim btnModificaNota As HtmlInputButton = New HtmlInputButton()
                btnModificaNota.Attributes.Add("class", "ButtonModify")
                Dim Url As String = "app=" + HttpUtility.JavaScriptStringEncode(Request("app"))
                Url += "&page=" + HttpUtility.JavaScriptStringEncode(Request("page"))
                Url += "&azione=" + HttpUtility.JavaScriptStringEncode(Request("azione"))
                Url += "&confermato=true"
                GeneraUrl(Url, True, True, False)
                Url += "&chiaveriga=" + HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
                Url += "&chiavenota=" + HttpUtility.JavaScriptStringEncode(Request("chiavenota"))
                Url += "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
                Url += "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked)+'"
                btnModificaNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');AjaxExecute('" & Url & "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
                CellDati.Controls.Add(btnModificaNota)
            ElseIf Request("azione") = "gestiscinoterigaintransito" Then
                Dim BtnInserisciNota As HtmlInputButton = New HtmlInputButton()
                BtnInserisciNota.Attributes.Add("class", "ButtonAdd")
                Dim Url As String = "app=" + HttpUtility.JavaScriptStringEncode(Request("app"))
                Url += "&page=" + HttpUtility.JavaScriptStringEncode(Request("page"))
                Url += "&azione=inseriscinotarigaintransito"
                GeneraUrl(Url, True, True, False)
                Url += "&chiaveriga=" + HttpUtility.JavaScriptStringEncode(Request("chiaveriga"))
                Url += "&nota='+ escape(encodeURIComponent($('" & Me.ClientID & "_TextNota').value)) +'"
                Url += "&riportanotasufattura='+encodeURIComponent($('" & Me.ClientID & "_CheckRiportaNotaSuFattura').checked)+'"
                BtnInserisciNota.Attributes.Add("onclick", "DeActivateActionKeyList('windownoteriga');DeActivateFunctionKeyList('toolwindownoteriga');AjaxExecute('" & Url & "','" + HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windownoteriga');")
                CellDati.Controls.Add(BtnInserisciNota)
            End If
            Row_Dati.Cells.Add(CellDati)
            Table_Dati.Rows.Add(Row_Dati)
            Return Table_Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region


End Class
