' Builds the pop-up windows and requests that send sales invoices to an accounting system.
' GeneraWindowTransferToContabilitaDaA_Tabella renders a filter form (invoice date range, code,
' causale, VAT register, an exclude-already-transferred flag), and its button posts those values
' back through AjaxExecute with confermato=true. ControllaTransferToContabilita reads the same
' request keys, validates them and asks FunzioniContabilita for a check summary.
' TransferToContabilita packs the same keys into one job string, starts a background job and emits
' a script that opens the progress monitor. The error builders show a failure message inside the
' same kind of WebWindow.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Variabili"
    ''' <summary>
    ''' Used below only to start the background job and to read its jobsType values; this file never
    ''' assigns it.
    ''' </summary>
    Dim FunzioniPegasoWeb As FunzioniPegasoWeb
    ''' <summary>
    ''' Reached below through calls such as ContrTransferToContabilita; its SoftwareContabilita enum
    ''' is read through the same name.
    ''' </summary>
    Dim FunzioniContabilita As FunzioniContabilita
#End Region

#Region "Trasferimento a contabilita"


#Region "Da A"

    ''' <summary>
    ''' Builds the filter form. The header goes in first, then an outer PadTable holds an inner
    ''' WhiteTable whose rows are 30% caption and 70% input. Any exception is logged, and the window
    ''' keeps only the controls that were added before the failure.
    ''' </summary>
    Private Sub GeneraWindowTransferToContabilitaDaA_Tabella(ByRef Window As WebWindow.WebWindow)
        Try
            GeneraWindowTransferToContabilitaDaA_Tabella_Intestazione(Window)

            'Generazione gruppo campi
            Dim Tabella As New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "PadCell"
            Dim Tabella2 As New Table
            Tabella2.CssClass = "WhiteTable"
            Tabella2.CellSpacing = 0
            Tabella2.CellPadding = 0
            Tabella2.Width = Unit.Percentage(100)
            Dim Riga2 As New TableRow
            Dim Cella2 As New TableCell
            Cella2.Width = Unit.Percentage(30)
            Cella2.CssClass = "BlueCell"
            ' Each caption is looked up in the Language dictionary. When the key is missing, the
            ' key itself is shown, so untranslated labels stay readable.
            If Language.ContainsKey("fattureda") Then
                Cella2.Text = Language("fattureda")
            Else
                Cella2.Text = "fattureda"
            End If
            Riga2.Cells.Add(Cella2)
            Cella2 = New TableCell
            ' The ID "DataFattureDa" matters. The submit script reads the year, month and day
            ' fields through ids built from this name and the control's ClientID.
            Dim SelezionaDataDa As New SelezionaData.SelezionaData(Login, "DataFattureDa", Me.ClientID & "_Container5", False)
            ' Defaults to the first day of the current month. The month is padded to two digits,
            ' so month 3 gives the year followed by "0301", which is the yyyyMMdd form that Parse
            ' receives.
            SelezionaDataDa.Parse(Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & "01")
            Cella2.Controls.Add(SelezionaDataDa)
            Cella2.Width = Unit.Percentage(70)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)
            Riga2 = New TableRow
            Cella2 = New TableCell
            Cella2.Width = Unit.Percentage(30)
            Cella2.CssClass = "BlueCell"
            If Language.ContainsKey("fatturea") Then
                Cella2.Text = Language("fatturea")
            Else
                Cella2.Text = "fatturea"
            End If
            Riga2.Cells.Add(Cella2)
            Cella2 = New TableCell
            ' Defaults to today in the same yyyyMMdd form, so the default range runs from the
            ' start of the month to today.
            Dim SelezionaDataA As New SelezionaData.SelezionaData(Login, "DataFattureA", Me.ClientID & "_Container5", False)
            SelezionaDataA.Parse(Date.Now.ToString("yyyyMMdd"))
            Cella2.Controls.Add(SelezionaDataA)
            Cella2.Width = Unit.Percentage(70)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            Riga2 = New TableRow
            Cella2 = New TableCell
            Cella2.Width = Unit.Percentage(30)
            Cella2.CssClass = "BlueCell"
            If Language.ContainsKey("codice") Then
                Cella2.Text = Language("codice")
            Else
                Cella2.Text = "codice"
            End If
            Riga2.Cells.Add(Cella2)
            Cella2 = New TableCell
            Dim TextCodice As New TextBox
            ' The ID must stay "TextCodice" because the submit script reads ClientID &
            ' "_TextCodice".
            TextCodice.ID = "TextCodice"
            TextCodice.Width = Unit.Percentage(100)
            Cella2.Controls.Add(TextCodice)
            Cella2.Width = Unit.Percentage(70)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            Riga2 = New TableRow
            Cella2 = New TableCell
            Cella2.Width = Unit.Percentage(30)
            Cella2.CssClass = "BlueCell"
            If Language.ContainsKey("causale") Then
                Cella2.Text = Language("causale")
            Else
                Cella2.Text = "causale"
            End If
            Riga2.Cells.Add(Cella2)
            Cella2 = New TableCell
            ' Lookup over an_causaliven. Its chosen key is read client-side from the "_Hidden"
            ' element of PopUpCausale.
            Dim PopUpCausale As New PopUpRicerca.PopupRicerca(Login, "PopUpCausale", "an_causaliven", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
            ' Autocomplete lists at most NumeroRigheAutocompletamento rows and starts after one
            ' typed character (set below).
            PopUpCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            PopUpCausale.DescriptionField = "DESCRIZIONE"
            ' The filter keeps this company's causali that have an empty STATO and a fiscal
            ' causale. That fiscal causale must link to an accounting causale whose VAT register
            ' has SENTCONTABILITA=1.
            PopUpCausale.Filter = "DITTA='" & Login.Azienda & "' AND STATO ='' AND CAUSALEFISCALE<>'' AND CAUSALEFISCALE IN (SELECT CODICE FROM an_causalicont WHERE CODREGIVA<>'' AND  CODREGIVA IN (SELECT CODICE FROM an_registriiva WHERE SENTCONTABILITA=1 ))"
            PopUpCausale.orderBy = "DESCRIZIONE"
            PopUpCausale.Width = Unit.Percentage(98)
            PopUpCausale.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            PopUpCausale.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            Cella2.Controls.Add(PopUpCausale)
            Cella2.Width = Unit.Percentage(70)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            Riga2 = New TableRow
            Cella2 = New TableCell
            Cella2.Width = Unit.Percentage(30)
            Cella2.CssClass = "BlueCell"
            If Language.ContainsKey("registroiva") Then
                Cella2.Text = Language("registroiva")
            Else
                Cella2.Text = "registroiva"
            End If
            Riga2.Cells.Add(Cella2)
            Cella2 = New TableCell
            Dim PopUpRegistroIva As New PopUpRicerca.PopupRicerca(Login, "PopUpRegistroIva", "an_registriiva", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False, Nothing)
            PopUpRegistroIva.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            PopUpRegistroIva.DescriptionField = "DESCRIZIONE"
            PopUpRegistroIva.CodeField = "CODICE"
            ' Uses the same SENTCONTABILITA=1 condition as the causale filter, so both pickers
            ' offer only registers that are flagged for transfer.
            PopUpRegistroIva.Filter = "DITTA='" & Login.Azienda & "' AND STATO ='' AND SENTCONTABILITA=1"
            PopUpRegistroIva.orderBy = "DESCRIZIONE"
            PopUpRegistroIva.Width = Unit.Percentage(98)
            PopUpRegistroIva.NumeroMinimoCaratteriXAutocompletamentoValue = 1
            PopUpRegistroIva.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            Cella2.Controls.Add(PopUpRegistroIva)
            Cella2.Width = Unit.Percentage(70)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            Riga2 = New TableRow
            Cella2 = New TableCell
            Cella2.ColumnSpan = 2
            Cella2.CssClass = "BlueCell"
            Dim LabelEscludiGiaTrasferite As New Label
            LabelEscludiGiaTrasferite.Text = " "
            If Language.ContainsKey("escludigiatrasferite") Then
                LabelEscludiGiaTrasferite.Text &= Language("escludigiatrasferite")
            Else
                LabelEscludiGiaTrasferite.Text &= "escludigiatrasferite"
            End If
            Cella2.Controls.Add(LabelEscludiGiaTrasferite)
            ' An HtmlInputCheckBox is used so the client script can read its checked property
            ' directly.
            Dim CheckEscludiGiaTrasferite As New System.Web.UI.HtmlControls.HtmlInputCheckBox
            CheckEscludiGiaTrasferite.ID = "CheckEscludiGiaTrasferite"
            ' Keeps the value from the previous post when one exists; otherwise the box starts
            ' checked. A value that is not a boolean string makes Boolean.Parse throw, and the
            ' outer Catch handles it.
            If (Request("escludigiatrasferite") & "").Trim <> "" Then
                CheckEscludiGiaTrasferite.Checked = Boolean.Parse(Request("escludigiatrasferite"))
            Else
                CheckEscludiGiaTrasferite.Checked = True
            End If
            Cella2.Controls.Add(CheckEscludiGiaTrasferite)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)


            ' Riga2 is not replaced here, so the button cell is added to the same row as the
            ' checkbox.
            Cella2 = New TableCell
            Cella2.Width = Unit.Percentage(10)
            Dim Submit As New System.Web.UI.HtmlControls.HtmlInputButton
            If Language.ContainsKey("conferma") Then
                Submit.Value = Language("conferma")
            Else
                Submit.Value = "conferma"
            End If
            Submit.Attributes.Add("class", "ButtonBlue")
            Dim Url As String = ""
            Url = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            Url &= "&confermato=true"
            ' The Url is later placed inside a single-quoted JavaScript string. Each '+ ... +'
            ' breaks out of that literal, so the date parts are read when the button is clicked.
            ' PadLeftNumber pads them to 4, 2 and 2 digits, which produces the yyyyMMdd integer
            ' that ControllaTransferToContabilita parses.
            Url &= "&datafatturada='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureDa_Giorno').value, 2) +'"
            Url &= "&datafatturaa='+ PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Anno').value, 4) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Mese').value, 2) + PadLeftNumber($('" & Me.ClientID & "_DataFattureA_Giorno').value, 2) +'"
            Url &= "&codice='+ $('" & Me.ClientID & "_TextCodice').value +'"
            Url &= "&causale='+ $('" & Me.ClientID & "_PopUpCausale_Hidden').value +'"
            Url &= "&registroiva='+ $('" & Me.ClientID & "_PopUpRegistroIva_Hidden').value +'"
            ' The value sent is the client checked value, which is what Boolean.Parse reads on the
            ' next request.
            Url &= "&escludigiatrasferite='+$('" & Me.ClientID & "_CheckEscludiGiaTrasferite').checked+'"

            ' GeneraUrl receives the assembled query before it is embedded in the onclick handler.
            GeneraUrl(Url, False, False, False)
            ' On click, the window's action and function key lists are turned off first. The
            ' confirmed request is then posted to the container that was named in the incoming
            ' request's container2.
            Submit.Attributes.Add("onclick", "DeActivateActionKeyList('windowtransfertocontabilitadaa');DeActivateFunctionKeyList('toolwindowtransfertocontabilitadaa');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowtransfertocontabilitadaa');")
            Cella2.Controls.Add(Submit)
            Riga2.Cells.Add(Cella2)
            Tabella2.Rows.Add(Riga2)

            Cella.Controls.Add(Tabella2)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Header strip shared by the filter window: a 60px icon cell with the invoice icon class,
    ''' followed by the localized title.
    ''' </summary>
    Private Sub GeneraWindowTransferToContabilitaDaA_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            'Generazione intestazione
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim Immagine As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Immagine.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Immagine)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("filecontabilita") Then
                Cella.Text = Language("filecontabilita")
            Else
                Cella.Text = "filecontabilita"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Shows the header and then one red cell holding Errore. The text is assigned as-is to the
    ''' cell.
    ''' </summary>
    Private Sub GeneraWindowErroreTransferContabilita_Tabella(ByRef Window As WebWindow.WebWindow, ByVal Errore As String)
        Try
            GeneraWindowErroreTransferContabilita_Tabella_Intestazione(Window)

            'Generazione gruppo campi
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "RedCell"
            Cella.Text = Errore
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as the filter header, with an error title instead.
    ''' </summary>
    Private Sub GeneraWindowErroreTransferContabilita_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            'Generazione intestazione
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim Immagine As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Immagine.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Immagine)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("erroregenerazionefilecontabilita") Then
                Cella.Text = Language("erroregenerazionefilecontabilita")
            Else
                Cella.Text = "erroregenerazionefilecontabilita"
            End If
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Returns either a summary produced by FunzioniContabilita or a short code: at_rangedatesel
    ''' for a reversed range, at_nofilter when no filter is set, or
    ''' er_ControllaTransferToContabilita on an exception. NumeroFattura is passed ByRef into the
    ''' FunzioniContabilita calls.
    ''' </summary>
    Private Function ControllaTransferToContabilita(ByRef NumeroFattura As String) As String
        Dim ModuloContabilita As FunzioniContabilita.SoftwareContabilita
        Dim ConnessioneContabilita As New System.Data.Odbc.OdbcConnection
        Try
            'apro connessione contabilita
            ConnessioneContabilita.ConnectionString = Login.DBAziendaString
            ' Opens an ODBC connection on the company database. Every exit, including the early
            ' Returns, closes it in Finally.
            ConnessioneContabilita.Open()
            'Determino il modulo di contabilita della ditta
            If ListaParametri.ContainsKey("MODCONTABILITA") Then
                ' Maps the MODCONTABILITA parameter to the enum. Appending "" and trimming
                ' protects against Nothing and padding. If the parameter is missing or matches no
                ' case, ModuloContabilita keeps its default enum value.
                Select Case (ListaParametri("MODCONTABILITA") & "").Trim
                    Case "GALDANEX_IBMACG"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_IBMACG
                    Case "GALDANEX_WINLINE"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_WINLINE
                    Case "GARROREL_WINLINE"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.GARROREL_WINLINE
                    Case "ELOS_TEAMSYS"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.ELOS_TEAMSYS
                    Case "EVTEBEX_LEMCO"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.EVTEBEX_LEMCO
                    Case "LOMB_JGALILEO"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.LOMB_JGALILEO
                    Case "PEGASOWEB"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.PEGASOWEB
                    Case "AS400_ACG"
                        ModuloContabilita = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                End Select
            End If
            Dim RiepilogoOperazione As String = ""
            ' The date-range branch applies only to the transfercontabilitadaa action. Any other
            ' action goes through the key-list overload below.
            If (Request("azione") & "").Trim = "transfercontabilitadaa" Then
                ' Starts as True, which matches the checkbox default, when escludigiatrasferite is
                ' absent.
                Dim RecuperaVenduto As Boolean = True
                Dim DataFatturaDa As Integer = 0
                Dim DataFatturaA As Integer = 0
                Dim Codice As String = ""
                Dim Causale As String = ""
                Dim RegistroIva As String = ""

                If Utility.IsDate(Request("datafatturada") & "") Then
                    ' The date is kept as a yyyyMMdd integer. A value that fails Utility.IsDate
                    ' leaves 0, which counts as no bound.
                    DataFatturaDa = Integer.Parse(Request("datafatturada"))
                Else
                End If

                If Utility.IsDate(Request("datafatturaa") & "") Then
                    DataFatturaA = Integer.Parse(Request("datafatturaa"))
                Else
                End If
                ' Compares only when both bounds are set. In yyyyMMdd, digits run from year down
                ' to day, so integer order is calendar order. For example, the last day of one
                ' month compares lower than the first day of the next.
                If DataFatturaA > 0 AndAlso DataFatturaDa > 0 Then
                    If DataFatturaA < DataFatturaDa Then
                        Return "at_rangedatesel"
                    Else
                    End If
                End If

                If (Request("codice") & "").Trim <> "" Then
                    Codice = (Request("codice") & "").Trim
                Else
                End If

                If (Request("causale") & "").Trim <> "" Then
                    Causale = (Request("causale") & "").Trim
                Else
                End If

                If (Request("registroiva") & "").Trim <> "" Then
                    RegistroIva = (Request("registroiva") & "").Trim
                Else
                End If
                If (Request("escludigiatrasferite") & "").Trim <> "" Then
                    RecuperaVenduto = Boolean.Parse(Request("escludigiatrasferite"))
                Else
                End If

                ' The exclude flag alone does not count as a filter. At least one date, a code, a
                ' causale or a register must be given.
                If DataFatturaA <= 0 AndAlso DataFatturaDa <= 0 AndAlso (Codice & "").Trim = "" AndAlso (Causale & "").Trim = "" AndAlso (RegistroIva & "").Trim = "" Then
                    Return "at_nofilter" ' "Devono essere inseriti dei parametri di selezione!"
                End If
                RiepilogoOperazione = FunzioniContabilita.ContrTransferToContabilita(ConnessioneContabilita, ModuloContabilita, DataFatturaDa, DataFatturaA, Codice, Causale, RegistroIva, NumeroFattura, RecuperaVenduto)
            Else
                ' This path uses the invoice keys passed in listachiavifatt, and the date and text
                ' filters are not used.
                RiepilogoOperazione = FunzioniContabilita.ContrTransferToContabilita(ConnessioneContabilita, ModuloContabilita, Request("listachiavifatt") & "", NumeroFattura)
            End If
            ' The explicit Close covers the normal path. The Finally block checks State, so it
            ' does not close twice.
            ConnessioneContabilita.Close()

            Return RiepilogoOperazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' After logging, the caller gets a fixed error code instead of the exception.
            Return "er_ControllaTransferToContabilita"
        Finally
            If ConnessioneContabilita.State <> ConnectionState.Closed Then
                ConnessioneContabilita.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts the transfer as a background job instead of running it in this request. On success,
    ''' it appends a script that polls the job's progress.
    ''' </summary>
    Private Sub TransferToContabilita()
        Try
            Dim StringaJob As String = ""

            ' The job parameters form one string joined by "-" in a fixed order: azione, exclude
            ' flag, from date, to date, codice, causale, registro IVA, invoice key list,
            ' Documento.Interno, kfattbollo. Fields are positional, so changing the order shifts
            ' the meaning of every later field for whatever reads this string.
            StringaJob &= (Request("azione") & "").Trim
            StringaJob &= "-" & (Request("escludigiatrasferite") & "").Trim
            ' The two dates are added untrimmed, unlike the text fields around them.
            StringaJob &= "-" & Request("datafatturada")
            StringaJob &= "-" & Request("datafatturaa")

            StringaJob &= "-" & (Request("codice") & "").Trim

            StringaJob &= "-" & (Request("causale") & "").Trim

            StringaJob &= "-" & (Request("registroiva") & "").Trim

            StringaJob &= "-" & (Request("listachiavifatt") & "").Trim

            StringaJob &= "-" & Documento.Interno

            StringaJob &= "-" & (Request("kfattbollo") & "").Trim

            ' The job is registered as a Utilità job named "TransferToContabilita" for the current
            ' company, user and session, with the parameter string above. The returned key
            ' identifies it for the progress monitor.
            Dim ChiaveJob As Integer = FunzioniPegasoWeb.LanciaJob(0, "TransferToContabilita", FunzioniPegasoWeb.jobsType.Utilità, Login.Azienda, Login.Utente, DateTime.Now, Login.SessionID, StringaJob, "", "", "", True, 0D, 0D)

            ' A negative key means the job was not started. The exception goes to the Catch below,
            ' so it is only logged and no monitor script is emitted.
            If ChiaveJob < 0 Then
                Throw New Exception("er_LanciaJob")
            Else
                'Procedura per andare in monitor avanzamento
                Dim jScript As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ' The script calls AjaxExecute with action aggiornaavanzamento, the job key and
                ' code, and the original action as azionetrasf. This lets the monitor poll this
                ' job and know which transfer started it.
                jScript.InnerHtml &= "AjaxExecute('" & "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
                jScript.InnerHtml &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
                jScript.InnerHtml &= "&azione=aggiornaavanzamento"
                jScript.InnerHtml &= "&lanciato=true"
                jScript.InnerHtml &= "&chiavejob=" & ChiaveJob
                jScript.InnerHtml &= "&codicejob=" & "TransferToContabilita"
                jScript.InnerHtml &= "&azionetrasf=" & System.Web.HttpUtility.JavaScriptStringEncode((Request("azione") & "").Trim)
                ' GeneraUrl runs on the query part only, before the closing quote and the
                ' container, method and flag arguments are appended.
                GeneraUrl(jScript.InnerHtml, False, False, True)
                jScript.InnerHtml &= "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST',null,false);"
                Me.Controls.Add(jScript)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region


#End Region


End Class
