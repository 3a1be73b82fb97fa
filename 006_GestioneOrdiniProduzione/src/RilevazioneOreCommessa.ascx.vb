' Builds a pop-up window for editing the start and end times of one production time record, and
' validates the fields posted when time records are changed or entered. The window code loads the
' record named by the "chiaverilevazione" request value, shows its employee, work centre, order
' and optional component, and pre-fills the date and time inputs. Its confirm button posts those
' same inputs back with "confermato=true". ControllaDatiLavorazione checks such a post in one of
' three modes (header edit, single entry, or numbered multi-row entry) and returns a message key,
' where an empty string means the data passed. Each method opens its own ODBC connection from
' Login.DBAziendaString, closes it in a Finally block, and logs any exception through
' Utility.LogRecord instead of rethrowing it.
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan.Extensions
Imports SelezionaData
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WebWindow

Partial Public Class OperazioniOreCommessa
    Inherits System.Web.UI.UserControl


#Region "VISUALIZZAZIONE DATI RILEVAZIONE"

#Region "MODIFICA TESTATA RILEVAZIONE (ORARIO)"

    ''' <summary>
    ''' genera la window per la modifica delle lavorazioni
    ''' </summary>
    Private Sub GeneraWindowModificaLavorazione_Tabella(ByRef Window As WebWindow.WebWindow)
        ' Fills the given window with a two-block layout. The first block holds read-only rows for
        ' the record plus the editable start and end inputs, and the second holds the confirm
        ' button. On any failure the exception is only logged, so the caller gets back a window
        ' holding whatever was added before the error, at least the heading.
        Dim Tabella As Table
        Dim Riga As TableRow
        Dim Cella As TableCell
        Dim TabellaContenuto As Table
        Dim RigaContenuto As TableRow
        Dim CellaContenuto As TableCell
        Dim ConnessioneAzienda As New OdbcConnection
        Try
            ' The connection is needed only for the record fetch and the description lookups; it
            ' is closed explicitly after rendering and again in Finally if an exception left it
            ' open.
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()

            'genera l'intestazione della window
            GeneraWindowModificaLavorazione_Tabella_Intestazione(Window)

            'leggo la struttura della rilevazione
            Dim ChiaveRilevazione As Integer = 0
            ' A missing, non-numeric, zero or negative key throws "er_chiave". That exception is
            ' caught and logged below, so the window ends up with its heading and no content.
            If Not Integer.TryParse(Request("chiaverilevazione"), ChiaveRilevazione) OrElse ChiaveRilevazione <= 0 Then
                Throw New Exception("er_chiave")
            End If
            Dim Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(ConnessioneAzienda, ChiaveRilevazione)
            ' A record whose Chiave is not positive counts as not found.
            If Not Rilevazione.Chiave > 0 Then Throw New Exception("er_RecuperaRilevazioneOre_" & ChiaveRilevazione)

            'associo il click del pulsante
            Dim StringaUrlParametriBase As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("app")))
            StringaUrlParametriBase &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("page")))
            StringaUrlParametriBase &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("azione")))
            StringaUrlParametriBase &= "&chiaverilevazione=" & Rilevazione.Chiave
            ' These fragments use the parameter names "datainizio" and "datafine", the same names
            ' the date pickers below and ControllaDatiLavorazione read back, so both sides must
            ' change together.
            StringaUrlParametriBase &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataInizio", "datainizio")
            StringaUrlParametriBase &= SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataFine", "datafine")
            ' Each fragment closes the surrounding JavaScript string, appends the encoded live
            ' value of a textbox read in the browser, and reopens the string. The element ids rely
            ' on the textbox IDs set further down, so renaming a textbox breaks this lookup.
            StringaUrlParametriBase &= "&orainizio='+ encodeURIComponent($('" & Me.ClientID & "_TextOraInizio').value)+'"
            StringaUrlParametriBase &= "&orafine='+ encodeURIComponent($('" & Me.ClientID & "_TextOraFine').value)+'"
            StringaUrlParametriBase &= "&minutiinizio='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiInizio').value)+'"
            StringaUrlParametriBase &= "&minutifine='+ encodeURIComponent($('" & Me.ClientID & "_TextMinutiFine').value)+'"
            GeneraUrl(StringaUrlParametriBase, True)

            'genero il contenuto della window
            Tabella = New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "PadCell"
            Cella.Width = Unit.Percentage(100)

            TabellaContenuto = New Table
            TabellaContenuto.CssClass = "WhiteTable"
            TabellaContenuto.Width = Unit.Percentage(100)
            TabellaContenuto.CellPadding = 1
            TabellaContenuto.CellSpacing = 0

            RigaContenuto = New TableRow
            CellaContenuto = New TableCell
            CellaContenuto.Width = Unit.Percentage(20)
            CellaContenuto.CssClass = "BlueCell"
            CellaContenuto.Text = Language.Translate("dipendente")
            RigaContenuto.Cells.Add(CellaContenuto)

            CellaContenuto = New TableCell
            CellaContenuto.Width = Unit.Percentage(80)
            ' Appending "" turns a Nothing code into an empty string so Trim cannot fail. An empty
            ' employee code leaves the cell blank instead of running a lookup.
            If (Rilevazione.CodiceDipendente & "").Trim <> "" Then
                ' The code is resolved against an_hr_dipendenti by its CODICE column, showing NOME
                ' and COGNOME joined by a space.
                CellaContenuto.Text = Utility.GetCodeValue(ConnessioneAzienda, "an_hr_dipendenti", Rilevazione.CodiceDipendente, "CODICE", "CONCAT(NOME, ' ', COGNOME)", True, Nothing, "", -1) & ""
            End If
            RigaContenuto.Cells.Add(CellaContenuto)
            TabellaContenuto.Rows.Add(RigaContenuto)

            RigaContenuto = New TableRow
            CellaContenuto = New TableCell
            CellaContenuto.CssClass = "BlueCell"
            CellaContenuto.Text = Language.Translate("centrodilavoro")
            RigaContenuto.Cells.Add(CellaContenuto)

            CellaContenuto = New TableCell
            If (Rilevazione.CentroDiLavoro & "").Trim <> "" Then
                CellaContenuto.Text = Utility.GetCodeValue(ConnessioneAzienda, "an_prz_impianti", Rilevazione.CentroDiLavoro, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            End If
            RigaContenuto.Cells.Add(CellaContenuto)
            TabellaContenuto.Rows.Add(RigaContenuto)

            RigaContenuto = New TableRow
            CellaContenuto = New TableCell
            CellaContenuto.CssClass = "BlueCell"
            CellaContenuto.Text = Language.Translate("commessa")
            RigaContenuto.Cells.Add(CellaContenuto)

            CellaContenuto = New TableCell
            If (Rilevazione.CodiceCommessa & "").Trim <> "" Then
                ' The order cell shows the raw code followed by its description looked up in
                ' dt_commes, for example "C12 - description".
                CellaContenuto.Text = Rilevazione.CodiceCommessa & " - " & Utility.GetCodeValue(ConnessioneAzienda, "dt_commes", Rilevazione.CodiceCommessa, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            End If
            RigaContenuto.Cells.Add(CellaContenuto)
            TabellaContenuto.Rows.Add(RigaContenuto)

            ' The component and barcode rows appear only when the record is tied to a component.
            ' The barcode cell shows the component key itself, the same value used to look up the
            ' dt_commes_detail row by CHIAVE.
            If Rilevazione.ChiaveComponente > 0 Then
                RigaContenuto = New TableRow
                CellaContenuto = New TableCell
                CellaContenuto.CssClass = "BlueCell"
                CellaContenuto.Text = Language.Translate("stazione")
                RigaContenuto.Cells.Add(CellaContenuto)

                CellaContenuto = New TableCell
                CellaContenuto.Text = Utility.GetCodeValue(ConnessioneAzienda, "dt_commes_detail", Rilevazione.ChiaveComponente, "CHIAVE", "CONCAT(CODICEPRODOTTO, ' - ', DESCRIZIONEPRODOTTO)", True, Nothing, "", -1) & ""
                RigaContenuto.Cells.Add(CellaContenuto)
                TabellaContenuto.Rows.Add(RigaContenuto)

                RigaContenuto = New TableRow
                CellaContenuto = New TableCell
                CellaContenuto.CssClass = "BlueCell"
                CellaContenuto.Text = Language.Translate("barcode")
                RigaContenuto.Cells.Add(CellaContenuto)

                CellaContenuto = New TableCell
                CellaContenuto.Text = Rilevazione.ChiaveComponente
                RigaContenuto.Cells.Add(CellaContenuto)
                TabellaContenuto.Rows.Add(RigaContenuto)
            End If


            'inizio
            RigaContenuto = New TableRow
            CellaContenuto = New TableCell
            CellaContenuto.CssClass = "BlueCell"
            CellaContenuto.Text = Language.Translate("inizio")
            RigaContenuto.Cells.Add(CellaContenuto)

            CellaContenuto = New TableCell
            ' Both date pickers share the same container id; their names "SelDataInizio" and
            ' "SelDataFine" are the ones passed to SelezionaData.GetRequest above.
            Dim DataPickerInizio As New SelezionaData.SelezionaData(Login, "SelDataInizio", Me.ClientID & "_Container5", False) With {.CssClass = "TextBottomAlign SelezionaDataInLine"}
            ' A valid date posted back in the request wins over the stored one, so values the user
            ' changed survive a round trip such as a failed validation. A stored value whose Year
            ' is 1 is DateTime.MinValue, meaning no start was recorded, and leaves the picker
            ' empty.
            If Utility.IsDate(Request("datainizio") & "") Then
                DataPickerInizio.Parse(Request("datainizio"))
            ElseIf Rilevazione.DataOraInizio.Year > 1 Then
                DataPickerInizio.Parse(Rilevazione.DataOraInizio.ToString("yyyyMMdd"))
            End If
            CellaContenuto.Controls.Add(DataPickerInizio)
            CellaContenuto.Controls.Add(New Literal With {.Text = "&nbsp;&nbsp;&nbsp;"})

            Dim TextOraInizio As New TextBox()
            TextOraInizio.ID = "TextOraInizio"
            TextOraInizio.CssClass = "InputWhite"
            TextOraInizio.Width = Unit.Percentage(8)
            TextOraInizio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            ' Like the date, a posted hour takes precedence. Otherwise the stored hour is shown
            ' unpadded, so a start at 08:05 fills the boxes with "8" and "5".
            If (Request("orainizio") & "").Trim <> "" Then
                TextOraInizio.Text = Request("orainizio")
            Else
                TextOraInizio.Text = Rilevazione.DataOraInizio.Hour
            End If
            CellaContenuto.Controls.Add(TextOraInizio)

            CellaContenuto.Controls.Add(New Literal With {.Text = "&nbsp;:&nbsp;"})

            Dim TextMinutiInizio As New TextBox()
            TextMinutiInizio.ID = "TextMinutiInizio"
            TextMinutiInizio.CssClass = "InputWhite"
            TextMinutiInizio.Width = Unit.Percentage(8)
            TextMinutiInizio.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            If (Request("minutiinizio") & "").Trim <> "" Then
                TextMinutiInizio.Text = Request("minutiinizio")
            Else
                TextMinutiInizio.Text = Rilevazione.DataOraInizio.Minute
            End If
            CellaContenuto.Controls.Add(TextMinutiInizio)
            RigaContenuto.Cells.Add(CellaContenuto)
            TabellaContenuto.Rows.Add(RigaContenuto)

            'fine
            RigaContenuto = New TableRow
            CellaContenuto = New TableCell
            CellaContenuto.CssClass = "BlueCell"
            CellaContenuto.Text = Language.Translate("fine")
            RigaContenuto.Cells.Add(CellaContenuto)

            CellaContenuto = New TableCell
            Dim DataPickerFine As New SelezionaData.SelezionaData(Login, "SelDataFine", Me.ClientID & "_Container5", False) With {.CssClass = "TextBottomAlign SelezionaDataInLine"}
            ' Same precedence as the start date: request first, then the stored end date unless it
            ' is DateTime.MinValue.
            If Utility.IsDate(Request("datafine") & "") Then
                DataPickerFine.Parse(Request("datafine"))
            ElseIf Rilevazione.DataOraFine.Year > 1 Then
                DataPickerFine.Parse(Rilevazione.DataOraFine.ToString("yyyyMMdd"))
            End If
            CellaContenuto.Controls.Add(DataPickerFine)
            CellaContenuto.Controls.Add(New Literal With {.Text = "&nbsp;&nbsp;&nbsp;"})

            Dim TextOraFine As New TextBox()
            TextOraFine.ID = "TextOraFine"
            TextOraFine.CssClass = "InputWhite"
            TextOraFine.Width = Unit.Percentage(8)
            TextOraFine.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            ' A posted end hour and minute take precedence over the stored DataOraFine values, as
            ' for the start fields.
            If (Request("orafine") & "").Trim <> "" Then
                TextOraFine.Text = Request("orafine")
            Else
                TextOraFine.Text = Rilevazione.DataOraFine.Hour
            End If
            CellaContenuto.Controls.Add(TextOraFine)

            CellaContenuto.Controls.Add(New Literal With {.Text = "&nbsp;:&nbsp;"})

            Dim TextMinutiFine As New TextBox()
            TextMinutiFine.ID = "TextMinutiFine"
            TextMinutiFine.CssClass = "InputWhite"
            TextMinutiFine.Width = Unit.Percentage(8)
            TextMinutiFine.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            If (Request("minutifine") & "").Trim <> "" Then
                TextMinutiFine.Text = Request("minutifine")
            Else
                TextMinutiFine.Text = Rilevazione.DataOraFine.Minute
            End If
            CellaContenuto.Controls.Add(TextMinutiFine)
            RigaContenuto.Cells.Add(CellaContenuto)
            TabellaContenuto.Rows.Add(RigaContenuto)

            Cella.Controls.Add(TabellaContenuto)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)


            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "PadCell"
            Cella.Width = Unit.Percentage(100)

            TabellaContenuto = New Table
            TabellaContenuto.CssClass = "WhiteTable"
            TabellaContenuto.Width = Unit.Percentage(100)
            TabellaContenuto.CellPadding = 1
            TabellaContenuto.CellSpacing = 0

            RigaContenuto = New TableRow
            CellaContenuto = New TableCell
            CellaContenuto.Width = Unit.Percentage(100)
            CellaContenuto.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As New System.Web.UI.HtmlControls.HtmlInputButton()
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' The click first calls DeActivateActionKeyList and DeActivateFunctionKeyList on the
            ' window's key lists. It then posts the collected parameters plus "confermato=true"
            ' through AjaxExecute, targeting the container named by the "container2" request
            ' value, which is JavaScript-encoded because it sits inside a quoted argument.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowlavorazione');" & _
                                                        "DeActivateFunctionKeyList('toolwindowlavorazione');" & _
                                                        "AjaxExecute('" & StringaUrlParametriBase & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowlavorazione');")
            ButtonConferma.Value = Language.Translate("conferma")
            CellaContenuto.Controls.Add(ButtonConferma)
            RigaContenuto.Cells.Add(CellaContenuto)
            TabellaContenuto.Rows.Add(RigaContenuto)

            Cella.Controls.Add(TabellaContenuto)
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

            ConnessioneAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Runs on every path, so the connection is closed even when an exception came before
            ' the explicit Close.
            If ConnessioneAzienda.State <> ConnectionState.Closed Then
                ConnessioneAzienda.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' controlla i dati della testata della rilevazione
    ''' </summary>
    Private Function ControllaDatiLavorazione(ByRef Parametro As String) As String
        ' Returns "" when the posted data is acceptable, or a message key. For multi-row input,
        ' the failing 1-based row number is also written into Parametro. Any exception, including
        ' a non-numeric value hitting CInt, Integer.Parse or ParseExact, or a work centre that
        ' cannot be found, is logged and turned into "er_ControllaDatiModificaTestata".
        Dim Connessione As New OdbcConnection(Login.DBAziendaString)
        Try
            Connessione.Open()

            ' Header edit mode: all six date and time fields are required before the combined
            ' start/end check. Each missing date returns "at_vuotodata" and each missing hour or
            ' minute returns "at_vuotoora".
            If (Request("azione") & "").Trim() = "modificalavorazione" Then
                'modifica testata rilevazione
                If Not Utility.IsDate(Request("datainizio") & "") Then Return "at_vuotodata"
                If Not Utility.IsDate(Request("datafine") & "") Then Return "at_vuotodata"
                If (Request("orainizio") & "").Trim = "" Then Return "at_vuotoora"
                If (Request("orafine") & "").Trim = "" Then Return "at_vuotoora"
                If (Request("minutiinizio") & "").Trim = "" Then Return "at_vuotoora"
                If (Request("minutifine") & "").Trim = "" Then Return "at_vuotoora"

                ' Values are converted with CInt here, so text that is present but not numeric
                ' throws and ends in the catch-all error key instead of "at_datanonvalida".
                If Not FunzioniOrdiniProduzione.ControllaValiditaDataOra(CInt(Request("datainizio")), CInt(Request("orainizio")), CInt(Request("minutiinizio")), CInt(Request("datafine")), CInt(Request("orafine")), CInt(Request("minutifine"))) Then
                    Return "at_datanonvalida"
                End If
            Else

                ' Multi-row mode is chosen by the mere presence of "numeroriga", even with an
                ' empty value.
                Dim DatiLavorazione As Boolean = Request("numeroriga") IsNot Nothing
                ' An order code or a component key is required. In Visual Basic, comparing a
                ' Nothing string with "" is True, so an absent "chiavecomponente" also counts as
                ' empty.
                If (Request("commessa") & "").Trim = "" AndAlso Request("chiavecomponente") = "" Then Return "at_vuotocommessa"
                If Not DatiLavorazione Then
                    If (Request("centrodilavoro") & "").Trim = "" Then Return "at_vuotocentrodilavoro"
                    ' The work centre must exist. When its SpecificaDipendenti flag is set, an
                    ' employee becomes mandatory for it.
                    Dim CentroDiLavoro As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione = FunzioniAnagrafiche.RecuperaImpiantoProduzione(Connessione, (Request("centrodilavoro") & "").Trim)
                    If CentroDiLavoro.Codice.IsEmpty Then Throw New Exception("er_RecuperaImpiantoProduzione_" & (Request("centrodilavoro") & "").Trim)
                    If CentroDiLavoro.SpecificaDipendenti = True AndAlso (Request("dipendente") & "").Trim = "" Then Return "at_vuotodipendente"

                    If Not Utility.IsDate(Request("datainizio") & "") Then Return "at_vuotodata"
                    If Not Utility.IsDate(Request("datafine") & "") Then Return "at_vuotodata"
                    If (Request("orainizio") & "").Trim = "" Then Return "at_vuotoora"
                    If (Request("orafine") & "").Trim = "" Then Return "at_vuotoora"
                    If (Request("minutiinizio") & "").Trim = "" Then Return "at_vuotoora"
                    If (Request("minutifine") & "").Trim = "" Then Return "at_vuotoora"

                    If Not FunzioniOrdiniProduzione.ControllaValiditaDataOra(CInt(Request("datainizio")), CInt(Request("orainizio")), CInt(Request("minutiinizio")), CInt(Request("datafine")), CInt(Request("orafine")), CInt(Request("minutifine"))) Then
                        Return "at_datanonvalida"
                    End If
                Else

                    ' An empty "numeroriga" falls back to a single row. A non-numeric value makes
                    ' Integer.Parse throw and ends in the catch-all error key.
                    Dim NumeroRilevazioni As Integer = 1
                    If (Request("numeroriga") & "").Trim <> "" Then NumeroRilevazioni = Integer.Parse(Request("numeroriga"))

                    Dim ContieneDati As Boolean = False
                    Dim Dipendente As String = ""
                    Dim Impianto As String = ""
                    ' Assigning Nothing to Integer or Decimal gives 0, and the later "<> Nothing"
                    ' tests compare against 0. A field holding 0, such as hour 0 or minute 0,
                    ' therefore counts as not filled when deciding whether a row is blank.
                    Dim Data As Integer = Nothing
                    Dim OraInizio As Integer = 0
                    Dim MinutiInizio As Integer = 0
                    Dim DataFine As Integer = 0
                    Dim OraFine As Integer = 0
                    Dim MinutiFine As Integer = 0
                    Dim Ore As Decimal = Nothing
                    Dim Nota As String = ""
                    Dim ContieneAlmenoUnaLavorazione As Boolean = False
                    Dim Dettagliato As Boolean = (Request("dettagliato") & "").Trim.ToLower = "true"

                    ' Rows are numbered from 1, and each field name carries the row number as a
                    ' suffix, e.g. "imp1", "dip1", "data1", and "ora1"/"min1" and
                    ' "dataf1"/"oraf1"/"minf1" in detailed mode. All numeric fields are reset to 0
                    ' at the start of each pass so values never leak from the previous row.
                    For indexriga As Integer = 1 To NumeroRilevazioni
                        Dipendente = Request("dip" & indexriga) & ""
                        Impianto = Request("imp" & indexriga) & ""
                        Data = 0 : OraInizio = 0 : MinutiInizio = 0 : DataFine = 0 : OraFine = 0 : MinutiFine = 0 : Ore = 0
                        Dim t1 As String = Request("data" & indexriga)
                        Dim CentroDiLavoro As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione
                        Dim t As Integer = 0
                        ' Text that does not parse as an integer leaves the field at 0 instead of
                        ' failing.
                        If Integer.TryParse(t1, t) Then Data = Integer.Parse(Request("data" & indexriga))
                        ' In detailed mode, a row carries start and end date and time. Otherwise
                        ' it carries a number of hours in "ore", which stays 0 unless it parses as
                        ' a decimal.
                        If Dettagliato Then
                            Dim TestOraInizio As String = Request("ora" & indexriga)
                            t = 0
                            If Integer.TryParse(TestOraInizio, t) Then OraInizio = Integer.Parse(Request("ora" & indexriga))
                            Dim TestMinutiInizio As String = Request("min" & indexriga)
                            t = 0
                            If Integer.TryParse(TestMinutiInizio, t) Then MinutiInizio = Integer.Parse(Request("min" & indexriga))

                            Dim TestDataFine As String = Request("dataf" & indexriga)
                            t = 0
                            If Integer.TryParse(TestDataFine, t) Then DataFine = Integer.Parse(Request("dataf" & indexriga))

                            Dim TestOraFine As String = Request("oraf" & indexriga)
                            t = 0
                            If Integer.TryParse(TestOraFine, t) Then OraFine = Integer.Parse(Request("oraf" & indexriga))
                            Dim TestMinutiFine As String = Request("minf" & indexriga)
                            t = 0
                            If Integer.TryParse(TestMinutiFine, t) Then MinutiFine = Integer.Parse(Request("minf" & indexriga))
                        Else
                            Dim TestOre As String = Request("ore" & indexriga)
                            Dim t2 As Decimal = Nothing
                            If Decimal.TryParse(TestOre, t2) Then
                                Ore = Decimal.Parse(Request("ore" & indexriga).Replace(".", ","))
                            End If
                        End If
                        Nota = Request("nota" & indexriga) & ""

                        'controllo se la riga contiene almeno un dato
                        ContieneDati = False
                        If Not ContieneDati AndAlso Impianto.IsNotEmpty Then ContieneDati = True
                        If Not ContieneDati AndAlso Dipendente.IsNotEmpty Then ContieneDati = True
                        If Not ContieneDati AndAlso Data <> Nothing Then ContieneDati = True
                        If Dettagliato Then
                            If Not ContieneDati AndAlso OraInizio <> Nothing Then ContieneDati = True
                            If Not ContieneDati AndAlso MinutiInizio <> Nothing Then ContieneDati = True
                            If Not ContieneDati AndAlso DataFine <> Nothing Then ContieneDati = True
                            If Not ContieneDati AndAlso OraFine <> Nothing Then ContieneDati = True
                            If Not ContieneDati AndAlso MinutiFine <> Nothing Then ContieneDati = True
                        Else
                            If Not ContieneDati AndAlso Ore <> Nothing Then ContieneDati = True
                        End If
                        If Not ContieneDati AndAlso Nota.IsNotEmpty Then ContieneDati = True

                        'se una riga contiene dei dati vado a controllarli
                        If Not ContieneDati Then Continue For
                        ContieneAlmenoUnaLavorazione = True
                        ' From here on, each failed check writes the row index into Parametro so
                        ' the caller can point the user at that row. The checks stop at the first
                        ' failing row.
                        If Impianto.IsEmpty Then
                            Parametro = indexriga
                            Return "at_multilavorazioni_impianto"
                        End If
                        CentroDiLavoro = FunzioniAnagrafiche.RecuperaImpiantoProduzione(Connessione, Impianto)
                        If CentroDiLavoro.Codice.IsEmpty Then Throw New Exception("er_RecuperaImpiantoProduzione_" & Impianto)
                        If CentroDiLavoro.SpecificaDipendenti = True AndAlso Dipendente.IsEmpty Then
                            Parametro = indexriga
                            Return "at_multilavorazioni_dipendente"
                        End If

                        ' Data is still 0 when the date was missing or non-numeric, and its text
                        ' "0" does not pass as a date, so such a row returns
                        ' "at_multilavorazioni_data".
                        If Not Utility.IsDate(CStr(Data)) Then
                            Parametro = indexriga
                            Return "at_multilavorazioni_data"
                        End If
                        If Dettagliato Then
                            ' Hours, minutes and seconds are padded to two digits to build an
                            ' HHmmss string. For example, hour 8 and minute 5 give "080500".
                            Dim OraInizioLavorazione As String = OraInizio.ToString("00") & MinutiInizio.ToString("00") & "00"
                            If Not Utility.IsTime(OraInizioLavorazione) Then
                                Parametro = indexriga
                                Return "at_multilavorazioni_orarioinizio"
                            End If
                            If Not Utility.IsDate(CStr(DataFine)) Then
                                Parametro = indexriga
                                Return "at_multilavorazioni_datafine"
                            End If
                            Dim OraFineLavorazione As String = OraFine.ToString("00") & MinutiFine.ToString("00") & "00"
                            If Not Utility.IsTime(OraFineLavorazione) Then
                                Parametro = indexriga
                                Return "at_multilavorazioni_orariofine"
                            End If
                            ' Data and DataFine are dates in yyyyMMdd form, so appending the
                            ' six-digit time gives exactly the "yyyyMMddHHmmss" pattern parsed
                            ' here.
                            Dim dat As DateTime = DateTime.ParseExact(Data & OraInizioLavorazione, "yyyyMMddHHmmss", Nothing)
                            Dim datf As DateTime = DateTime.ParseExact(DataFine & OraFineLavorazione, "yyyyMMddHHmmss", Nothing)
                            ' The start must be strictly before the end; an identical start and
                            ' end instant is rejected.
                            If dat >= datf Then
                                Parametro = indexriga
                                Return "at_multilavorazioni_iniziofine"
                            End If
                        Else
                            ' In hours mode, a filled row needs a positive amount. A value that
                            ' failed to parse is 0 and also fails here.
                            If Ore <= 0 Then
                                Parametro = indexriga
                                Return "at_multilavorazioni_ore"
                            End If
                        End If
                    Next

                    ' Reached only if every row was blank.
                    If Not ContieneAlmenoUnaLavorazione Then Return "at_nessunalavorazioneinserita"
                End If
            End If

            ' An empty return string is the success signal for the caller.
            Connessione.Close()
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaTestata"
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Function

#End Region


#End Region

End Class
