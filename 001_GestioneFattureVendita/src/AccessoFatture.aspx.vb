' Builds the popup windows that this user control shows for sales-invoice operations, and runs the
' action behind one of them. The zip window renders a filter form with invoice number and date
' ranges, a customer lookup, a reason lookup and an e-invoicing status list. Its confirm button
' assembles, in the browser, a request that carries the live field values as z-prefixed parameters
' plus confirmato=true, and posts it back through AjaxExecute. GeneraZip reads those parameters,
' opens a transaction on each of two ODBC connections, asks the kernel to build the zip, and emits
' a script that opens the result in the file viewer. The withholding window preselects the first
' withholding code found on the invoice's rows and posts the chosen code back the same way. Each
' method logs its exceptions through Utility.LogRecord instead of rethrowing them.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ControlliGrafici
Imports System.IO
Imports PWKernel
Imports VB = Microsoft.VisualBasic
Imports System.Data.Odbc
Imports WebWindow
Imports SelezionaData
Imports Siberix.ReportWriter
Imports System.Drawing
Imports System.Web
Imports PopUpRicerca
Imports FileUpload

Partial Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Used only to fetch the list of transmission document type codes that restricts the reason
    ''' lookup in the zip filter form.
    ''' </summary>
    Dim FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Row limit passed as LimiteDiRigheContainerOpzioni to every lookup popup created in this
    ''' region.
    ''' </summary>
    Dim NumeroRigheAutocompletamento As Integer
#Region "Window Zip"

    ''' <summary>
    ''' Adds the header and then the filter form to Window. The form is one PadTable cell holding a
    ''' WhiteTable whose rows follow a six-column pattern: label 15%, field 34%, spacer 2%, label
    ''' 13%, spacer 2%, field. If anything throws partway, the catch only logs it; the header is
    ''' already in the window but the form table is not, because it is added last.
    ''' </summary>
    Private Sub GeneraWindowZip_Tabella(ByRef Window As WebWindow.WebWindow, ByRef DBdata As OdbcConnection)
        Try
            'Colona sinistra
            'tabella
            GeneraWindowZip_Tabella_Intestazione(Window)

            ' Outer table. Its single padded cell wraps the white table that holds all the fields.
            Dim Tabella As Table = New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim RigaTabella As TableRow
            Dim CellaTabella As TableCell

            RigaTabella = New TableRow
            CellaTabella = New TableCell
            CellaTabella.CssClass = "PadCell"
            Dim TabellaBianca As Table = New Table
            Dim RigaTabellaBianca As TableRow
            Dim CellaTabellaBianca As TableCell

            TabellaBianca.CssClass = "WhiteTable"
            TabellaBianca.CellSpacing = 0
            TabellaBianca.CellPadding = 0
            TabellaBianca.Width = Unit.Percentage(100)

            'testo primo criterio
            RigaTabellaBianca = New TableRow
            CellaTabellaBianca = New TableCell

            'legenda numero fattura
            CellaTabellaBianca.Width = Unit.Percentage(15)
            CellaTabellaBianca.CssClass = "BlueCell"
            ' Every caption uses this pattern: the translated text when Language has the key,
            ' otherwise the key itself, so a missing translation shows the raw key instead of
            ' failing.
            If Language.ContainsKey("numeroda") = True Then
                CellaTabellaBianca.Text = Language("numeroda")
            Else
                CellaTabellaBianca.Text = "numeroda"
            End If
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'numero fattura primo valore
            CellaTabellaBianca = New TableCell
            ' The ID matters: the confirm button's script reads this box as ClientID &
            ' "_CercaNumeroDa", so renaming it here without changing the script sends an empty or
            ' broken value.
            Dim CercaNumeroFatturaDa As New TextBox
            CercaNumeroFatturaDa.ID = "CercaNumeroDa"
            CercaNumeroFatturaDa.Width = System.Web.UI.WebControls.Unit.Percentage(96)
            CercaNumeroFatturaDa.Text = ""
            CellaTabellaBianca.Controls.Add(CercaNumeroFatturaDa)
            CellaTabellaBianca.Width = Unit.Percentage(34)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(2)
            CellaTabellaBianca.Text = ""
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'legenda numero fattura
            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(13)
            CellaTabellaBianca.CssClass = "BlueCell"
            CellaTabellaBianca.HorizontalAlign = HorizontalAlign.Right
            If Language.ContainsKey("a") = True Then
                CellaTabellaBianca.Text = Language("a")
            Else
                CellaTabellaBianca.Text = "a"
            End If
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(2)
            CellaTabellaBianca.Text = ""
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'numero fattura secondo valore
            CellaTabellaBianca = New TableCell
            ' The same variable is reused for the upper bound of the range. Its ID, CercaNumeroA,
            ' is the one the script reads for znumerofatturaa.
            CercaNumeroFatturaDa = New TextBox
            CercaNumeroFatturaDa.ID = "CercaNumeroA"
            CercaNumeroFatturaDa.Width = System.Web.UI.WebControls.Unit.Percentage(96)
            CercaNumeroFatturaDa.Text = ""
            CellaTabellaBianca.Controls.Add(CercaNumeroFatturaDa)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            TabellaBianca.Rows.Add(RigaTabellaBianca)

            'testo data
            RigaTabellaBianca = New TableRow

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(15)
            CellaTabellaBianca.CssClass = "BlueCell"
            If Language.ContainsKey("datada") = True Then
                CellaTabellaBianca.Text = Language("datada")
            Else
                CellaTabellaBianca.Text = "datada"
            End If
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'data primo valore
            CellaTabellaBianca = New TableCell
            ' The lower date defaults to the first day of the current month. The month is
            ' left-padded to two digits, so month 3 gives year & "03" & "01", an eight-digit
            ' yyyyMMdd string for Parse.
            Dim DataFatt As New SelezionaData.SelezionaData(Login, "DataFattureDa", Me.ClientID & "_Container5", False)
            DataFatt.Parse(CStr(DateTime.Now.Year) & CStr(DateTime.Now.Month).ToString.PadLeft(2, "0") & "01")
            CellaTabellaBianca.Controls.Add(DataFatt)
            CellaTabellaBianca.Width = Unit.Percentage(34)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(2)
            CellaTabellaBianca.Text = ""
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'legenda data
            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(13)
            CellaTabellaBianca.CssClass = "BlueCell"
            CellaTabellaBianca.HorizontalAlign = HorizontalAlign.Right
            If Language.ContainsKey("a") = True Then
                CellaTabellaBianca.Text = Language("a")
            Else
                CellaTabellaBianca.Text = "a"
            End If
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(2)
            CellaTabellaBianca.Text = ""
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'data secondo valore
            CellaTabellaBianca = New TableCell
            ' The upper date picker shares the same options container as the lower one and
            ' defaults to today in yyyyMMdd.
            DataFatt = New SelezionaData.SelezionaData(Login, "DataFattureA", Me.ClientID & "_Container5", False)
            DataFatt.Parse(DateTime.Now.ToString("yyyyMMdd"))
            CellaTabellaBianca.Controls.Add(DataFatt)
            CellaTabellaBianca.Width = Unit.Percentage(34)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            TabellaBianca.Rows.Add(RigaTabellaBianca)

            'intestatario
            RigaTabellaBianca = New TableRow

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(15)
            CellaTabellaBianca.CssClass = "BlueCell"
            If Language.ContainsKey("intestatario") = True Then
                CellaTabellaBianca.Text = Language("intestatario")
            Else
                CellaTabellaBianca.Text = "intestatario"
            End If
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'ricerca intestatario
            CellaTabellaBianca = New TableCell
            ' Customer lookup on an_enti, restricted to rows with TIPO = 'CLIENTE', showing
            ' RAGIONE and keyed by CODICE. The button script reads this popup's "_Hidden" element,
            ' so the selection reaches the server only through that element.
            Dim CercaCliente As New PopUpRicerca.PopupRicerca(Login, "PopUpIntestario", "an_enti", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID + "_Container5", False, Nothing)

            CercaCliente.CodeField = "CODICE"
            CercaCliente.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            CercaCliente.DescriptionField = "RAGIONE"
            CercaCliente.Filter = "TIPO = 'CLIENTE'"
            CercaCliente.Width = Unit.Percentage(98)
            CercaCliente.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            CercaCliente.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Mixed

            CellaTabellaBianca.Controls.Add(CercaCliente)
            CellaTabellaBianca.Width = Unit.Percentage(34)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(2)
            CellaTabellaBianca.Text = ""
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'causale
            'legenda causale
            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(13)
            CellaTabellaBianca.HorizontalAlign = HorizontalAlign.Right
            CellaTabellaBianca.CssClass = "BlueCell"
            If Language.ContainsKey("causale") = True Then
                CellaTabellaBianca.Text = Language("causale")
            Else
                CellaTabellaBianca.Text = "causale"
            End If
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(2)
            CellaTabellaBianca.Text = ""
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'ricerca causale
            CellaTabellaBianca = New TableCell
            ' The variable is reused for the reason lookup on an_causaliven. The button script
            ' reads it by the ID "PopUpCausale".
            CercaCliente = New PopUpRicerca.PopupRicerca(Login, "PopUpCausale", "an_causaliven", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID + "_Container5", False, Nothing)

            CercaCliente.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            CercaCliente.DescriptionField = "DESCRIZIONE"
            ' Shows reasons that are not tied to a company, plus those tied to the logged-in
            ' company.
            CercaCliente.Filter = " (DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')"

            'PER CAUSALI SOLO DI VENDITA NON ANCORA SCADUTE
            CercaCliente.Filter &= " AND (STATO IS NULL OR STATO = '')"
            ' The kernel returns a comma-separated code list for flows "1,4". Replacing each comma
            ' with "','" turns it into a quoted SQL list, so a result of "A,B" becomes
            ' IN('A','B'). A Nothing result becomes "" through the & "", which gives IN('') and
            ' matches only empty codes. Trim only touches the ends, so any spaces after the commas
            ' stay inside the quotes.
            CercaCliente.Filter &= " AND NOFATTELE = 0 AND TIPODOCTRASM IN('" & (FunzioniAnagrafiche.RecuperaListaCodTipoDocTrasmDaFlusso(DBdata, CStr(1) & "," & CStr(4)) & "").Trim.Replace(",", "','") & "')"

            CercaCliente.orderBy = "DESCRIZIONE"
            CercaCliente.Width = Unit.Percentage(98)
            CercaCliente.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            CercaCliente.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Mixed

            CellaTabellaBianca.Controls.Add(CercaCliente)
            CellaTabellaBianca.Width = Unit.Percentage(34)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            TabellaBianca.Rows.Add(RigaTabellaBianca)

            'statofattura
            RigaTabellaBianca = New TableRow

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(15)
            CellaTabellaBianca.CssClass = "BlueCell"
            If Language.ContainsKey("statofattele") = True Then
                CellaTabellaBianca.Text = Language("statofattele")
            Else
                CellaTabellaBianca.Text = "statofattele"
            End If
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'selezione stato
            CellaTabellaBianca = New TableCell
            ' Status filter. Its ID is read by the script as ClientID & "_DropStato", and the
            ' selected item's Value is sent as zstato.
            Dim DropStato As New DropDownList
            DropStato.Width = Unit.Percentage(90)
            DropStato.CssClass = "FieldSearch"
            DropStato.ID = "DropStato"

            Dim ListItem As ListItem
            ListItem = New ListItem
            If Language.ContainsKey("nessuno") = True Then
                ListItem.Text = Language("nessuno")
            Else
                ListItem.Text = "nessuno"
            End If
            ' Item values are the numeric status codes that GeneraZip converts back with CInt. The
            ' list order (0, 7, 1, 2, 3, 4, 5, 99, -1) is display order, not numeric order.
            ListItem.Value = 0
            DropStato.Items.Add(ListItem)

            ListItem = New ListItem
            If Language.ContainsKey("intransitoversosdi") = True Then
                ListItem.Text = Language("intransitoversosdi")
            Else
                ListItem.Text = "intransitoversosdi"
            End If
            ListItem.Value = 7
            DropStato.Items.Add(ListItem)

            ListItem = New ListItem
            If Language.ContainsKey("inviato") = True Then
                ListItem.Text = Language("inviato")
            Else
                ListItem.Text = "inviato"
            End If
            ListItem.Value = 1
            DropStato.Items.Add(ListItem)

            ListItem = New ListItem
            If Language.ContainsKey("inviatosdi") = True Then
                ListItem.Text = Language("inviatosdi")
            Else
                ListItem.Text = "inviatosdi"
            End If
            ListItem.Value = 2
            DropStato.Items.Add(ListItem)

            ListItem = New ListItem
            If Language.ContainsKey("anomalia") = True Then
                ListItem.Text = Language("anomalia")
            Else
                ListItem.Text = "anomalia"
            End If
            ListItem.Value = 3
            DropStato.Items.Add(ListItem)

            ListItem = New ListItem
            If Language.ContainsKey("scartata") = True Then
                ListItem.Text = Language("scartata")
            Else
                ListItem.Text = "scartata"
            End If
            ListItem.Value = 4
            DropStato.Items.Add(ListItem)

            ListItem = New ListItem
            If Language.ContainsKey("confermata") = True Then
                ListItem.Text = Language("confermata")
            Else
                ListItem.Text = "confermata"
            End If
            ListItem.Value = 5
            DropStato.Items.Add(ListItem)

            ListItem = New ListItem
            If Language.ContainsKey("inviatoconfermata") = True Then
                ListItem.Text = Language("inviatoconfermata")
            Else
                ListItem.Text = "inviatoconfermata"
            End If
            ListItem.Value = 99
            DropStato.Items.Add(ListItem)

            ListItem = New ListItem
            If Language.ContainsKey("esclusa") = True Then
                ListItem.Text = Language("esclusa")
            Else
                ListItem.Text = "esclusa"
            End If
            ListItem.Value = -1
            DropStato.Items.Add(ListItem)

            CellaTabellaBianca.Controls.Add(DropStato)
            ' The default is the integer value of the Confermata enum member. That value must
            ' match one of the item values added above. A DropDownList that already has items
            ' throws when given an unknown SelectedValue, and the catch would then leave the
            ' window without the form.
            DropStato.SelectedValue = CInt(PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Confermata)

            CellaTabellaBianca.Width = Unit.Percentage(34)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            'fine prima parte
            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(2)
            ' With the label and field before it, this cell's span of 4 fills the row out to the
            ' six columns used by the other rows.
            CellaTabellaBianca.ColumnSpan = 4
            CellaTabellaBianca.Text = ""
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            TabellaBianca.Rows.Add(RigaTabellaBianca)

            'Button
            RigaTabellaBianca = New TableRow

            CellaTabellaBianca = New TableCell
            ' A span of 6 covers the full row width so the button can be right-aligned under all
            ' the fields.
            CellaTabellaBianca.ColumnSpan = 6
            CellaTabellaBianca.HorizontalAlign = HorizontalAlign.Right
            Dim BottoneTabella As New System.Web.UI.HtmlControls.HtmlInputButton
            If Language.ContainsKey("conferma") = True Then
                BottoneTabella.Value = Language("conferma")
            Else
                BottoneTabella.Value = "conferma"
            End If

            BottoneTabella.Attributes.Add("class", "ButtonBlue")
            Dim Url As String = ""
            ' Server-side values are JavaScript-encoded because the whole URL ends up inside a
            ' single-quoted string in the onclick handler.
            Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&confermato=true"
            ' Each "'+ ... +'" closes the JavaScript string literal, inserts an expression and
            ' reopens the literal. The browser therefore reads the live field value at click time;
            ' the value is not fixed when the page is rendered.
            Url &= "&znumerofatturada='+ $('" & Me.ClientID & "_CercaNumeroDa').value +'"
            Url &= "&znumerofatturaa='+ $('" & Me.ClientID & "_CercaNumeroA').value +'"
            ' The date is rebuilt from the picker's Anno, Mese and Giorno sub-fields, padded to 4,
            ' 2 and 2 digits; for example month 3 and day 7 become "03" and "07". The result is
            ' the yyyyMMdd integer form that GeneraZip expects.
            Url &= "&zdatafatturada='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Giorno').value, 2) +'"
            Url &= "&zdatafatturaa='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Giorno').value, 2) +'"
            Url &= "&zcausale='+ $('" & Me.ClientID & "_PopUpCausale_Hidden').value +'"
            Url &= "&zintestatario='+ $('" & Me.ClientID & "_PopUpIntestario_Hidden').value +'"
            Url &= "&zstato='+ $('" & Me.ClientID & "_DropStato').value +'"

            GeneraUrl(Url, False, False, False)
            ' Clicking turns off the keyboard lists registered for the zip window, then posts the
            ' built query to the container named by the request's container2 parameter.
            BottoneTabella.Attributes.Add("onclick", "DeActivateActionKeyList('windowzip');DeActivateFunctionKeyList('toolwindowzip');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowzip');")
            CellaTabellaBianca.Controls.Add(BottoneTabella)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            TabellaBianca.Rows.Add(RigaTabellaBianca)
            CellaTabella.Controls.Add(TabellaBianca)

            'Fine tabella
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            ' The exception is only logged, so the caller still adds whatever part of the window
            ' was already built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    'tabella filtro
    Private Sub GeneraWindowZip_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Draws the zip window header: an icon cell 60 pixels wide and a translated explanation.
        ' It is added to the window before the filter form table.
        Try
            'Colona sinistra
            'Tabella descrizione
            Dim Tabella As Table = New Table

            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim RigaTabella As TableRow
            Dim CellaTabella As TableCell

            RigaTabella = New TableRow
            'Disegno l'icona
            CellaTabella = New TableCell
            CellaTabella.Width = Unit.Pixel(60)
            Dim Icona As New HtmlControls.HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv zip")
            CellaTabella.Controls.Add(Icona)

            RigaTabella.Cells.Add(CellaTabella)

            CellaTabella = New TableCell
            CellaTabella.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionegenerazip") = True Then
                CellaTabella.Text = Language("spiegazionegenerazip")
            Else
                CellaTabella.Text = "spiegazionegenerazip"
            End If
            RigaTabella.Cells.Add(CellaTabella)

            Tabella.Rows.Add(RigaTabella)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the filter form is confirmed. It reads the z-prefixed parameters, builds the
    ''' e-invoice zip inside two transactions, one on the company database and one on the archive
    ''' database, and opens the result in a new browser window. Any failure rolls back whatever
    ''' transaction exists and returns to the invoice search with the key er_generazip.
    ''' </summary>
    Private Sub GeneraZip()
        Dim DBData As New OdbcConnection
        Dim DbArchivioData As New OdbcConnection

        Dim TrDBData As OdbcTransaction = Nothing
        Dim TrDbArchivioData As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DbArchivioData.ConnectionString = Login.DBArchivioString

            ' If the second Open fails, no transaction exists yet, and the Finally still closes
            ' the first connection.
            DBData.Open()
            DbArchivioData.Open()

            TrDBData = DBData.BeginTransaction
            TrDbArchivioData = DbArchivioData.BeginTransaction

            Dim NumeroFatturaDa As String = ""
            Dim NumeroFatturaA As String = ""
            Dim DataFatturaDa As Integer = 0
            Dim DataFatturaA As Integer = 0
            Dim Causale As String = ""
            Dim Intestatario As String = ""
            Dim Stato As PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica = PWKernel.FunzioniFattureVendita.StatoFatturazioneElettronica.Confermata

            ' Appending "" turns a missing parameter into an empty string, so Trim cannot fail on
            ' Nothing.
            NumeroFatturaDa = (Request("znumerofatturada") & "").Trim
            NumeroFatturaA = (Request("znumerofatturaa") & "").Trim
            ' A date bound is used only if Utility.IsDate accepts it; otherwise it stays 0. A 0
            ' also counts as "no bound" in the filter check below.
            If Utility.IsDate(Request("zdatafatturada")) Then
                DataFatturaDa = CInt(Request("zdatafatturada"))
            End If
            If Utility.IsDate(Request("zdatafatturaa")) Then
                DataFatturaA = CInt(Request("zdatafatturaa"))
            End If
            Causale = (Request("zcausale") & "").Trim
            Intestatario = (Request("zintestatario") & "").Trim

            ' An empty zstato keeps the Confermata default. A non-numeric value makes CInt throw,
            ' which ends in the catch and the er_generazip redirect.
            If (Request("zstato") & "").Trim <> "" Then
                Stato = CInt(Request("zstato"))
            End If

            ' At least one of number, date, reason or customer must be given. The status alone
            ' does not count as a filter, since it always has a value.
            If (NumeroFatturaDa & "").Trim = "" AndAlso (NumeroFatturaA & "").Trim = "" AndAlso (Causale & "").Trim = "" AndAlso (Intestatario & "").Trim = "" AndAlso DataFatturaDa <= 0 AndAlso DataFatturaA <= 0 Then
                Throw New Exception("er_NoFilter")
            End If

            ' An empty file name from the kernel is treated as failure. The exception message
            ' packs every filter value so the log shows exactly what was requested.
            Dim NomeFileZip As String = FunzioniFattureVendita.GeneraZipFattureEle(DBData, TrDBData, DbArchivioData, TrDbArchivioData, DataFatturaDa, DataFatturaA, NumeroFatturaDa, NumeroFatturaA, Intestatario, Causale, Stato)
            If (NomeFileZip & "").Trim = "" Then
                Throw New Exception("er_GeneraZipFattureEle_" & DataFatturaDa & "_" & DataFatturaA & "_" & NumeroFatturaDa & "_" & NumeroFatturaA & "_" & Intestatario & "_" & Causale & "_" & CInt(Stato))
            End If

            ' TrDBData is cleared right after its commit so that, if the archive commit then
            ' throws, the catch does not try to roll back a transaction that is already committed.
            TrDBData.Commit()
            TrDBData = Nothing
            TrDbArchivioData.Commit()

            ' Both connections are closed before the script is emitted; the Finally only closes
            ' those still open after an error.
            DBData.Close()
            DbArchivioData.Close()

            Dim ScriptBlockDocumento As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("script")
            ' The zip's file name is encrypted with Utility.CryptData before it is placed in the
            ' query string of fileviewer.aspx, and the mime is set to zip.
            Dim Script As String = "window.open('fileviewer.aspx?file=" & Utility.CryptData(NomeFileZip) & "&mime=zip'); "
            ScriptBlockDocumento.InnerHtml = Script
            Me.Controls.Add(ScriptBlockDocumento)
        Catch ex As Exception
            If Not TrDBData Is Nothing Then
                TrDBData.Rollback()
            End If
            If Not TrDbArchivioData Is Nothing Then
                TrDbArchivioData.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ' Returns the user to the invoice search, passing the error key.
            VaiRicercaFattura("er_generazip", "")
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DbArchivioData.State <> ConnectionState.Closed Then
                DbArchivioData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the 450x200 withholding-code window in the container named by container2. It
    ''' registers empty action and function key lists under the same names that the close handler
    ''' and the Continua button deactivate. It also adds the Container4 and Container5 divs that the
    ''' lookup popup uses for its options and popup content.
    ''' </summary>
    Private Sub GeneraWindowRitenute()
        Try
            Dim Window As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windowritenute", True, Request("container2"))
            If Language.ContainsKey("settaritenuta") = True Then
                Window.Title = Language("settaritenuta")
            Else
                Window.Title = "settaritenuta"
            End If
            Window.Width = 450
            Window.Height = 200

            GeneraWindowRitenute_Tabella(Window)

            ' Closing the window deactivates the two key lists registered just below, keeping
            ' their names in step with the KeyboardManager instances.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowritenute');DeActivateFunctionKeyList('toolwindowritenute');"

            Me.Controls.Add(Window)

            Dim KeyboardManager As ControlliGrafici.KeyboardManager = New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowritenute")
            Me.Controls.Add(KeyboardManager)

            KeyboardManager = New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowritenute")
            Me.Controls.Add(KeyboardManager)

            Dim ScriptBlock As HtmlControls.HtmlGenericControl = New HtmlControls.HtmlGenericControl("DIV")
            ' Rendered with the control's ClientID prefix, these IDs match the Me.ClientID +
            ' "_Container4" and "_Container5" strings passed to the lookup.
            ScriptBlock.ID = "Container4"
            Me.Controls.Add(ScriptBlock)

            ScriptBlock = New HtmlControls.HtmlGenericControl("DIV")
            ScriptBlock.ID = "Container5"
            Me.Controls.Add(ScriptBlock)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the withholding window. It finds the withholding code already used on the invoice
    ''' given by chiavefattura, then renders a lookup for the code and a Continua button that posts
    ''' it back with codritenuta and chiavifatt. An empty or non-numeric chiavefattura makes CInt
    ''' throw, and the catch leaves the window with no content.
    ''' </summary>
    Private Sub GeneraWindowRitenute_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            Dim CodRitenuta As String = ""
            Dim RigheFatture As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(CInt((Request("chiavefattura") & "").Trim), "", False, CType(0, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota), "", "")
            If Not RigheFatture Is Nothing AndAlso RigheFatture.Count > 0 Then
                ' Only the first row with a non-empty withholding code is used; later rows are not
                ' compared with it.
                For Each RigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura In RigheFatture
                    If (RigaFattura.CodRitenuta & "").Trim <> "" Then
                        CodRitenuta = (RigaFattura.CodRitenuta & "").Trim
                        Exit For
                    End If
                Next
            End If

            GeneraWindowRitenute_Tabella_Intestazione(Window)

            Dim Tabella As Table = New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim RigaTabella As TableRow
            Dim CellaTabella As TableCell

            RigaTabella = New TableRow
            CellaTabella = New TableCell
            CellaTabella.CssClass = "PadCell"
            Dim TabellaBianca As Table = New Table

            TabellaBianca.CssClass = "WhiteTable"
            TabellaBianca.CellSpacing = 0
            TabellaBianca.CellPadding = 2
            TabellaBianca.Width = Unit.Percentage(100)

            'testo codice ritenuta
            Dim RigaTabellaBianca As TableRow = New TableRow
            Dim CellaTabellaBianca As TableCell = New TableCell
            CellaTabellaBianca.Width = Unit.Percentage(20)
            CellaTabellaBianca.CssClass = "BlueCell"
            If Language.ContainsKey("codritenuta") = True Then
                CellaTabellaBianca.Text = Language("codritenuta")
            Else
                CellaTabellaBianca.Text = "codritenuta"
            End If
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.ColumnSpan = 3
            Dim RicerCodRitenuta As PopUpRicerca.PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "FindCodRitenuta", "an_ritacconto", Me.ClientID + "_Container4", Login.DBAziendaString, Application, Me.ClientID + "_Container5", False, Nothing)
            RicerCodRitenuta.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicerCodRitenuta.DescriptionField = "DESCRIZIONE"
            RicerCodRitenuta.FiltraDitta = True
            RicerCodRitenuta.FiltraStato = True
            RicerCodRitenuta.Width = Unit.Percentage(98)
            RicerCodRitenuta.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            RicerCodRitenuta.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Mixed
            ' When the invoice already has a code, the lookup is filtered to exactly that CODICE,
            ' so no other code can be picked. With no code found, only the company and status
            ' filters apply.
            If (CodRitenuta & "").Trim <> "" Then
                RicerCodRitenuta.Filter = " CODICE='" & (CodRitenuta & "").Trim & "'"
            End If
            ' A codritenuta already in the request takes priority over the code found on the
            ' invoice rows, so a re-rendered window keeps the user's choice.
            If (Request("codritenuta") & "").Trim <> "" Then
                RicerCodRitenuta.Value = Request("codritenuta")
            Else
                RicerCodRitenuta.Value = (CodRitenuta & "").Trim
            End If
            CellaTabellaBianca.Controls.Add(RicerCodRitenuta)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            TabellaBianca.Rows.Add(RigaTabellaBianca)

            'riga vuota
            RigaTabellaBianca = New TableRow

            ' Empty row that only adds vertical space before the button.
            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.ColumnSpan = 2
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            TabellaBianca.Rows.Add(RigaTabellaBianca)

            'Button
            RigaTabellaBianca = New TableRow

            CellaTabellaBianca = New TableCell
            CellaTabellaBianca.ColumnSpan = 2
            CellaTabellaBianca.HorizontalAlign = HorizontalAlign.Right
            Dim BottoneTabella As New HtmlControls.HtmlInputButton
            ' Unlike the other captions, this label is fixed text and is not looked up in
            ' Language.
            BottoneTabella.Value = "Continua"

            BottoneTabella.Attributes.Add("class", "ButtonBlue")
            Dim Url As String = ""
            Url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&confermato=true"
            ' The chosen code is read from the lookup's hidden element at click time. The
            ' chiavifatt parameter is copied unchanged from the current request.
            Url &= "&codritenuta='+ $('" & Me.ClientID & "_FindCodRitenuta_Hidden').value +'"
            Url &= "&chiavifatt=" & HttpUtility.JavaScriptStringEncode(Request("chiavifatt"))

            GeneraUrl(Url, True, False, True)
            ' The same deactivate-then-post sequence as the zip window, aimed at windowritenute
            ' and the container named by container2.
            Url = "DeActivateActionKeyList('windowritenute');DeActivateFunctionKeyList('toolwindowritenute');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowritenute')"
            BottoneTabella.Attributes.Add("onclick", Url)
            CellaTabellaBianca.Controls.Add(BottoneTabella)
            RigaTabellaBianca.Cells.Add(CellaTabellaBianca)

            TabellaBianca.Rows.Add(RigaTabellaBianca)

            CellaTabella.Controls.Add(TabellaBianca)

            'Fine tabella
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            ' As with the other builders, the error is only logged and the window is shown with
            ' whatever was added before the failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region


End Class
