' Builds and handles the lot-change window for order components in a production-order control: a
' footer form for entering a new reading, plus the server actions that add or delete readings and
' then redraw the window. The footer renders a lot dropdown, a print-number box, a user lookup and
' a date/time picker, and wires an Add button whose URL takes the field values at click time. The
' URL carries on the current filters, paging and sorting through GeneraUrl, so the request that
' handles the add can rebuild the same view. The rest of the file holds record-lock warning
' windows and small navigation helpers, each of which emits a script that reloads a page of the
' control through AjaxExecute.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.Drawing
Imports OnBarcode.Barcode.BarcodeScanner
Imports Siberix.ReportWriter
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Globalization
Imports PWKernel
Imports Newtonsoft.Json

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "DICHIARAZIONI"

    ' PWKernel
#End Region

#Region "GESTIONE CAMBIO LOTTO COMPONENTI GALDANEX"

    ''' <summary>
    ''' Funzione che genera la tabella footer contenente una linea di inserimento 
    ''' </summary>
    Private Function GeneraWindowCambioLottoComponentiGALDANEX_Tabella_Footer(ByRef DBData As OdbcConnection, ByVal Errore As String) As Table
        ' Any failure, including a lot whose stock record cannot be loaded, is logged and the
        ' method returns Nothing instead of a partial table.
        Try
            Dim Tabella As Table
            Dim Riga As TableRow
            Dim Cella As TableCell

            Tabella = New Table
            Tabella.CssClass = "InTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Riga = New TableRow

            Cella = New TableCell
            Cella.Width = Unit.Pixel(100)
            Cella.Text = "Lotto"
            Riga.Cells.Add(Cella)

            ' Dropdown lotto
            Dim DropLotto As DropDownList

            Cella = New TableCell
            Cella.Width = Unit.Pixel(300)

            DropLotto = New DropDownList
            DropLotto.ID = "DropLotto"

            ' The transit-warehouse company parameter, when present and not blank, limits the
            ' withdrawals that are read; otherwise an empty warehouse is passed.
            Dim Deposito As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso
            (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                Deposito = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            End If

            ' Withdrawals can repeat the same lot, so their lot keys are gathered here with
            ' duplicates dropped, and each lot appears only once in the dropdown. For example,
            ' withdrawals on lots 7, 7 and 9 give two options.
            Dim ListaChiaviLotto As New ArrayList
            Dim ListaPrelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.ComponenteGALDANEX, Request("chiavecomponente"), Deposito, 0)
            For Each DbRecord In ListaPrelievi
                Dim Prelievo As PWKernel.FunzioniControlloQualita.Prelievo = CType(DbRecord, PWKernel.FunzioniControlloQualita.Prelievo)

                ' lista associativa per non portare due volte un lotto di default
                If Not ListaChiaviLotto.Contains(Prelievo.ChiaveLottoPrelievo) Then
                    ListaChiaviLotto.Add(Prelievo.ChiaveLottoPrelievo)
                End If
            Next

            ' Keys of zero or less are skipped. Every other key must resolve to a stock record, or
            ' the exception below aborts the whole footer. The option shows the internal lot code
            ' and posts the lot key.
            For Each IdLotto As Integer In ListaChiaviLotto
                If IdLotto > 0 Then
                    Dim GiacenzaLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, IdLotto)
                    If GiacenzaLotto.Chiave <= 0 Then
                        Throw New Exception("er_RecuraGiacenzaLotto")
                    End If

                    ' The option value is the stock record's key, which
                    ' AggiungiRilevazioneCambioLottoComponentiGALDANEX later reads back from the
                    ' "lotto" parameter.
                    Dim Opzione As ListItem = New ListItem(GiacenzaLotto.LottoInterno, CStr(GiacenzaLotto.Chiave))
                    DropLotto.Items.Add(Opzione)
                End If
            Next

            DropLotto.Width = Unit.Percentage(80)
            Cella.Controls.Add(DropLotto)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Pixel(100)
            Cella.Text = "N° stampata"
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Pixel(300)

            Dim TextNumeroStampata As TextBox
            TextNumeroStampata = New TextBox
            ' The Add button's script finds this box as ClientID & "_TextNumeroStampata", so the
            ' ID must stay in step with the URL built below; the same holds for DropLotto, TextOre
            ' and TextMinuti.
            TextNumeroStampata.ID = "TextNumeroStampata"
            TextNumeroStampata.Width = Unit.Percentage(80)
            TextNumeroStampata.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            TextNumeroStampata.CssClass = "InputWhite"
            Cella.Controls.Add(TextNumeroStampata)
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.Text = "Utente"
            Riga.Cells.Add(Cella)
            Cella = New TableCell

            Dim Utente As PopUpRicerca.PopupRicerca
            ' The user lookup is searched without a company filter and shows first and last name
            ' together. Its chosen value is read by the Add script from the
            ' "_RicercaUtente_Hidden" element.
            Utente = New PopUpRicerca.PopupRicerca(Login, "RicercaUtente", "an_hr_dipendenti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            Utente.DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
            Utente.Width = Unit.Percentage(80)
            Utente.FiltraDitta = False

            Cella.Controls.Add(Utente)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Text = "Data ora"
            Riga.Cells.Add(Cella)
            Cella = New TableCell

            Dim Data As SelezionaData.SelezionaData
            ' The script reads the picker through the "_SelData_Anno/Mese/Giorno" elements, so the
            ' control name "SelData" is part of the URL contract.
            Data = New SelezionaData.SelezionaData(Login, "SelData", ClientID & "_Container5", False)
            Data.Width = Unit.Pixel(110)
            Cella.Controls.Add(Data)

            Dim LabelTra As Label
            LabelTra = New Label
            LabelTra.Text = " HH: "
            Cella.Controls.Add(LabelTra)

            Dim TextOre As TextBox
            TextOre = New TextBox
            TextOre.ID = "TextOre"
            TextOre.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            TextOre.CssClass = "InputWhite"
            TextOre.Width = Unit.Pixel(20)
            Cella.Controls.Add(TextOre)

            LabelTra = New Label
            LabelTra.Text = " mm: "
            Cella.Controls.Add(LabelTra)

            Dim TextMinuti As TextBox
            TextMinuti = New TextBox
            TextMinuti.ID = "TextMinuti"
            TextMinuti.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            TextMinuti.CssClass = "InputWhite"
            TextMinuti.Width = Unit.Pixel(20)
            Cella.Controls.Add(TextMinuti)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            ' A message row appears only for a non-blank Errore. The text is the localized string
            ' for that key, or the key itself when no translation exists.
            If (Errore & "").Trim <> "" Then
                Riga = New TableRow
                Cella = New TableCell
                Cella.ColumnSpan = 4
                Cella.CssClass = "RedCell"

                If Language.ContainsKey(Errore) Then
                    Cella.Text = Language(Errore)
                Else
                    Cella.Text = Errore
                End If
                Riga.Cells.Add(Cella)
                Tabella.Rows.Add(Riga)
            End If

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 4
            Cella.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonAdd As HtmlInputButton
            ButtonAdd = New HtmlInputButton
            ButtonAdd.Attributes.Add("class", "ButtonBlue")
            ButtonAdd.Value = "Aggiungi"

            ' The URL is built as the inside of a single-quoted JavaScript literal. Server values
            ' are escaped with CodificaStringaScript, while each `'+ ... +'` fragment leaves the
            ' literal so that the browser adds the live field values when the button is clicked.
            Dim Url As String = "app=" & CodificaStringaScript(Request("app"))
            Url &= "&page=" & CodificaStringaScript(Request("page"))
            Url &= "&azione=aggiungirilevazionecambiolottocomponentihtp"
            Url &= "&chiavecomponente=" & CodificaStringaScript(Request("chiavecomponente"))
            Url &= "&lotto='+ encodeURIComponent($('" & ClientID & "_DropLotto').value)+'"
            Url &= "&numerostampata='+ encodeURIComponent($('" & ClientID & "_TextNumeroStampata').value)+'"
            Url &= "&utente='+ encodeURIComponent($('" & ClientID & "_RicercaUtente_Hidden').value)+'"
            ' The date is sent as year padded to 4 digits, then month and day padded to 2, which
            ' matches the "yyyyMMdd" part of the ParseExact format used when the reading is added.
            Url &= "&data=' + PadLeftNumber($('" & ClientID & "_SelData_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelData_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelData_Giorno').value, 2) +'"
            Url &= "&ora='+ encodeURIComponent($('" & ClientID & "_TextOre').value)+'"
            Url &= "&minuti='+ encodeURIComponent($('" & ClientID & "_TextMinuti').value)+'"

            ' GeneraUrl must run after all the page-specific parameters, because it appends to the
            ' same ByRef string the filters, paging, sorting and view modes, so the response can
            ' redraw the same context.
            GeneraUrl(Url, True, True)

            ' The click first turns off this window's action and function key lists, then posts
            ' the URL and loads the response into the container named by the request's container2.
            ButtonAdd.Attributes.Add("onclick", "DeActivateActionKeyList('windowcambiolottocomponentihtp');DeActivateFunctionKeyList('toolwindowcambiolottocomponentihtp');AjaxExecute('" & Url & "','" & CodificaStringaScript(Request("container2")) & "','POST','windowcambiolottocomponentihtp');")

            Cella.Controls.Add(ButtonAdd)

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The reading key comes straight from the request. If the delete reports failure, the
    ''' exception is logged and the window is not redrawn.
    ''' </summary>
    Private Sub EliminaRilevazioneCambioLottoComponentiGALDANEX()
        Try
            Dim IsDeleted As Boolean = FunzioniOrdiniProduzione.EliminaRilevazioneCambioLottoComponenteGALDANEX(Request("chiaverilevazione"))
            If Not IsDeleted Then
                Throw New Exception("er_EliminaRilevazioneCambioLottoComponenteGALDANEX")
            End If
            GeneraWindowCambioLottoComponentiGALDANEX("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order, and the first one that fails redraws the window with its
    ''' message key and stops. The database write happens only after every check has passed.
    ''' </summary>
    Private Sub AggiungiRilevazioneCambioLottoComponentiGALDANEX()
        Try
            ' With no component key there is nothing to attach the reading to, so the method
            ' returns without redrawing anything.
            If (Request("chiavecomponente") & "").Trim = "" Then
                Exit Sub
            End If

            ' The component's bill-of-materials row gives the order key, component key and product
            ' code that the insert needs, and the order key is also used to load the existing
            ' readings.
            Dim Distinta As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine = FunzioniOrdiniProduzione.RecuperaDistinta(Request("chiavecomponente"))
            If Distinta.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinta")
            End If

            ' controlli
            If (Request("utente") & "").Trim = "" Then
                GeneraWindowCambioLottoComponentiGALDANEX("at_utente")
                Exit Sub
            End If
            If (Request("numerostampata") & "").Trim = "" Then
                GeneraWindowCambioLottoComponentiGALDANEX("at_numerostampata")
                Exit Sub
            End If
            ' This threshold starts at 0 and, among the order's readings that have an end date and
            ' a non-blank note, follows the note of the one with the highest key met so far.
            Dim NumeroStampataAutoIncrement As Integer = 0

            ' validazione sul numero stampata
            Dim ListaRilevazioni As List(Of PWKernel.FunzioniOrdiniProduzione.RilevazioneOre) = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveOrdine(Distinta.ChiaveOrdine)
            ' se presenti rilevazioni faccio ulteriori controlli solo su inserimenti effettuati per cambio lotto e con data fine non vuota
            If ListaRilevazioni.Count > 0 Then
                Dim UltimaRilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = Nothing
                For Each Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In ListaRilevazioni
                    ' A year greater than 1 is how an unset DateTime (year 1) is told apart from a
                    ' real end time. The note is parsed as an integer, so a non-numeric note
                    ' throws and the add is logged and abandoned.
                    If Rilevazione.DataOraFine.Year > 1 AndAlso Rilevazione.Chiave > UltimaRilevazione.Chiave AndAlso (Rilevazione.Nota & "").Trim <> "" Then
                        UltimaRilevazione = Rilevazione
                        NumeroStampataAutoIncrement = Int32.Parse(UltimaRilevazione.Nota)
                    End If
                Next
            End If

            ' The posted text is compared numerically with the threshold. For example, with a last
            ' qualifying note of "12", a print number of 13 is refused with "at_numerostampata"
            ' and 12 passes; with no qualifying reading the threshold stays 0.
            If Request("numerostampata") > NumeroStampataAutoIncrement Then
                GeneraWindowCambioLottoComponentiGALDANEX("at_numerostampata")
                Exit Sub
            End If
            If (Request("lotto") & "").Trim = "" Then
                GeneraWindowCambioLottoComponentiGALDANEX("at_lotto")
                Exit Sub
            End If
            ' Only the date is checked for validity here. Hour and minutes are checked only for
            ' being present, so a bad value shows up as a ParseExact exception below and is
            ' logged.
            If Not Utility.IsDate(Request("data") & "") Then
                GeneraWindowCambioLottoComponentiGALDANEX("at_data")
                Exit Sub
            End If
            If (Request("ora") & "").Trim = "" Then
                GeneraWindowCambioLottoComponentiGALDANEX("at_ora")
                Exit Sub
            End If
            If (Request("minuti") & "").Trim = "" Then
                GeneraWindowCambioLottoComponentiGALDANEX("at_minuti")
                Exit Sub
            End If

            ' Parametri
            Dim Utente As String = Request("utente") & ""
            Dim NumeroStampata As Integer = Request("numerostampata")
            ' The stock record is loaded from the posted lot key, and its internal lot code, not
            ' the key, is what gets stored with the reading.
            Dim GiacenzaLotto As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(Request("lotto"))
            If GiacenzaLotto.Chiave <= 0 Then
                Throw New Exception("er_RecuraTestataLotto")
            End If

            Dim DataOra As DateTime
            ' Hour and minutes are zero-padded to two digits and seconds are fixed at 00. For
            ' example, data "yyyyMMdd", ora "7" and minuti "5" become "yyyyMMdd 07:05:00". A fresh
            ' DateTimeFormatInfo makes the parse independent of the server culture.
            DataOra = DateTime.ParseExact(Request("data") & " " & Request("ora").ToString.PadLeft(2, "0"c) & ":" & Request("minuti").ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New DateTimeFormatInfo())

            ' The print number is stored together with the order, user, timestamp, component key,
            ' product code and internal lot. A result of zero or less is treated as a failed
            ' insert.
            Dim IsInsert As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneCambioLottoComponenteGALDANEX(Distinta.ChiaveOrdine, 0, NumeroStampata, Utente, DataOra, Distinta.Chiave, Distinta.CodiceProdotto, GiacenzaLotto.LottoInterno)
            If IsInsert <= 0 Then
                Throw New Exception("er_InserisciRilevazioneCambioLottoComponenteGALDANEX")
            End If

            ' On success the window is redrawn with no message. Every exception path only logs, so
            ' the client gets no redraw in that case.
            GeneraWindowCambioLottoComponentiGALDANEX("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Builds a warning window saying the item is in use by another user. Each text piece is
    ''' localized when a translation exists and falls back to the raw key otherwise.
    ''' </summary>
    Private Sub GeneraWindowInformazioniRecordLock(ByVal SessionID As String)
        Try
            Dim WindowInformazioni As WebWindow.InfoWindow

            WindowInformazioni = New WebWindow.InfoWindow(Login, "WindowInformazioni")
            WindowInformazioni.Width = 300
            WindowInformazioni.Height = 120
            If Language.ContainsKey("attenzione") Then
                WindowInformazioni.Title = Language("attenzione")
            Else
                WindowInformazioni.Title = "attenzione"
            End If
            WindowInformazioni.Icon = WebWindow.InfoWindow.IconType.Warning
            If Language.ContainsKey("elementoinusodautente") Then
                WindowInformazioni.Message &= Language("elementoinusodautente")
            Else
                WindowInformazioni.Message &= "elementoinusodautente"
            End If
            WindowInformazioni.Message &= " "
            ' The other user's description is added only when a session id is given; otherwise the
            ' message just has two spaces between the localized parts.
            If SessionID & "" <> "" Then
                WindowInformazioni.Message &= Utility.RecuperaInformazioniLogin(SessionID).DescrizioneUtente
            End If
            WindowInformazioni.Message &= " "
            If Language.ContainsKey("permotividisicurezza") Then
                WindowInformazioni.Message &= Language("permotividisicurezza")
            Else
                WindowInformazioni.Message &= "permotividisicurezza"
            End If

            ' The window is added to this control's own Controls collection, so it shows up in
            ' whatever response this control is rendering.
            Me.Controls.Add(WindowInformazioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Same warning as GeneraWindowInformazioniRecordLock; only the closing message key differs,
    ''' the one used in the synchronize case.
    ''' </summary>
    Private Sub GeneraWindowInformazioniRecordLockSincronizza(ByVal SessionID As String)
        Try
            Dim WindowInformazioni As WebWindow.InfoWindow

            WindowInformazioni = New WebWindow.InfoWindow(Login, "WindowInformazioni")
            WindowInformazioni.Width = 300
            WindowInformazioni.Height = 120
            If Language.ContainsKey("attenzione") Then
                WindowInformazioni.Title = Language("attenzione")
            Else
                WindowInformazioni.Title = "attenzione"
            End If
            WindowInformazioni.Icon = WebWindow.InfoWindow.IconType.Warning
            If Language.ContainsKey("elementoinusodautente") Then
                WindowInformazioni.Message &= Language("elementoinusodautente")
            Else
                WindowInformazioni.Message &= "elementoinusodautente"
            End If
            WindowInformazioni.Message &= " "
            If SessionID & "" <> "" Then
                WindowInformazioni.Message &= Utility.RecuperaInformazioniLogin(SessionID).DescrizioneUtente
            End If
            WindowInformazioni.Message &= " "
            If Language.ContainsKey("permotividisicurezzasincronizza") Then
                WindowInformazioni.Message &= Language("permotividisicurezzasincronizza")
            Else
                WindowInformazioni.Message &= "permotividisicurezzasincronizza"
            End If

            Me.Controls.Add(WindowInformazioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Like the other Vai* helpers, it does no navigation on the server: it emits a script block
    ''' that, once rendered, posts a "caricatabella" request for a fixed page and loads the reply
    ''' into container1.
    ''' </summary>
    Private Sub VaiRicercaOrdine(ByVal Informazioni As String)
        Try
            Dim Script As HtmlGenericControl
            Script = New HtmlGenericControl("SCRIPT")

            Dim Url As String = "app=" & CodificaStringaScript(Request("app"))
            Url &= "&page=5"
            Url &= "&azione=caricatabella"
            ' Informazioni is escaped before it goes into the URL so that quotes in the message
            ' cannot end the JavaScript literal early.
            Url &= "&informazioni=" & CodificaStringaScript(Informazioni)
            GeneraUrl(Url, True)

            Script.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaStringaScript(Request("container1")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other helpers it also sends the current order key, so the target page opens on
    ''' the same order. Informazioni is optional and defaults to empty.
    ''' </summary>
    Private Sub VaiSchedaOrdine(Optional ByVal Informazioni As String = "")
        Try
            Dim Script As HtmlGenericControl
            Script = New HtmlGenericControl("SCRIPT")

            Dim Url As String = "app=" & CodificaStringaScript(Request("app"))
            Url &= "&page=6"
            Url &= "&azione=caricatabella"
            Url &= "&informazioni=" & CodificaStringaScript(Informazioni)
            Url &= "&chiaveordine=" & CodificaStringaScript(Request("chiaveordine"))
            GeneraUrl(Url, True)

            Script.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaStringaScript(Request("container1")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed page 3 with the usual filter and tab context; the reply goes to container1.
    ''' </summary>
    Private Sub VaiGestioneMontaggio(ByVal Informazioni As String)
        Try
            Dim Script As HtmlGenericControl
            Script = New HtmlGenericControl("SCRIPT")

            Dim Url As String = "app=" & CodificaStringaScript(Request("app"))
            Url &= "&page=3"
            Url &= "&azione=caricatabella"
            Url &= "&informazioni=" & CodificaStringaScript(Informazioni)
            GeneraUrl(Url, True)

            Script.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaStringaScript(Request("container1")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed page 4 with the usual filter and tab context; the reply goes to container1.
    ''' </summary>
    Private Sub VaiGestioneLavorazioni(ByVal Informazioni As String)
        Try
            Dim Script As HtmlGenericControl
            Script = New HtmlGenericControl("SCRIPT")

            Dim Url As String = "app=" & CodificaStringaScript(Request("app"))
            Url &= "&page=4"
            Url &= "&azione=caricatabella"
            Url &= "&informazioni=" & CodificaStringaScript(Informazioni)
            GeneraUrl(Url, True)

            Script.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaStringaScript(Request("container1")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Differs from the other helpers in two ways: GeneraUrl is called without the tab parameter,
    ''' and the reply is loaded into container2 instead of container1.
    ''' </summary>
    Private Sub VaiDesktop(ByVal Informazioni As String)
        Try
            Dim Script As HtmlGenericControl
            Script = New HtmlGenericControl("SCRIPT")

            Dim Url As String = "app=" & CodificaStringaScript(Request("app"))
            Url &= "&page=1"
            Url &= "&azione=caricatabella"
            Url &= "&informazioni=" & CodificaStringaScript(Informazioni)
            GeneraUrl(Url, False)

            Script.InnerHtml = "AjaxExecute('" & Url & "','" & CodificaStringaScript(Request("container2")) & "','POST');"
            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends to Url, in place, the parameters that keep the user's context. Plain values are
    ''' escaped for a JavaScript literal, while free-text filters are validated and then wrapped in
    ''' encodeURIComponent at run time. Callers must embed the result inside a single-quoted script
    ''' string. On an exception the error is logged and Url keeps whatever had been appended so far.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, Optional ByVal TabSel As Boolean = True, Optional ByVal CercaLineaProduzione As Boolean = True, Optional ByVal AggiuntiviDistinta As Boolean = False)
        Dim ListaDistinte As ArrayList

        Try
            'toolbar e tab selezionato
            Url &= "&container1=" & CodificaStringaScript(Request("container1"))
            Url &= "&container2=" & CodificaStringaScript(Request("container2"))
            Url &= "&container3=" & CodificaStringaScript(Request("container3"))
            ' These `'+encodeURIComponent('...')+'` pieces assume that the surrounding URL is
            ' itself inside a single-quoted JavaScript string, which each caller provides.
            Url &= "&origine='+encodeURIComponent('" & Utility.ValidateString(Request("origine") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            If TabSel Then Url &= "&tab='+encodeURIComponent('" & Utility.ValidateString(Request("tab") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&modalitagestione='+encodeURIComponent('" & Utility.ValidateString(Request("modalitagestione") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            'filtri 
            Url &= "&cercacodicecommessa='+encodeURIComponent('" & Utility.ValidateString(Request("cercacodicecommessa") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&cercastazione='+encodeURIComponent('" & Utility.ValidateString(Request("cercastazione") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&cercadipendente='+encodeURIComponent('" & Utility.ValidateString(Request("cercadipendente") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&cercacentrodilavoro='+encodeURIComponent('" & Utility.ValidateString(Request("cercacentrodilavoro") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&cercadatada='+encodeURIComponent('" & Utility.ValidateString(Request("cercadatada") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&cercadataa='+encodeURIComponent('" & Utility.ValidateString(Request("cercadataa") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            If CercaLineaProduzione Then Url &= "&cercalineaproduzione='+ encodeURIComponent('" & Utility.ValidateString(Request("cercalineaproduzione") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&cercaanno=" & CodificaStringaScript(Request("cercaanno"))
            Url &= "&cercanumeroordine='+ encodeURIComponent('" & Utility.ValidateString(Request("cercanumeroordine") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&cercaprodotto='+ encodeURIComponent('" & Utility.ValidateString(Request("cercaprodotto") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&cercastatoordine='+ encodeURIComponent('" & Utility.ValidateString(Request("cercastatoordine") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&provenienza='+ encodeURIComponent('" & Utility.ValidateString(Request("provenienza") & "", TelnoVan.TelnoVan.MatchType.NormalText) & "')+'"
            Url &= "&modalitaricerca=" & CodificaStringaScript(Request("modalitaricerca"))

            Url &= "&actualpage=" & CodificaStringaScript(Request("actualpage"))
            Url &= "&totalpage=" & CodificaStringaScript(Request("totalpage"))

            'ordinamenti
            Url &= "&orddettaglio=" & CodificaStringaScript(Request("orddettaglio"))
            Url &= "&ordverso=" & CodificaStringaScript(Request("ordverso"))

            'modalita visualizzazione tabella
            Url &= "&modalitastampaetich=" & CodificaStringaScript((Request("modalitastampaetich") & "").Trim)
            Url &= "&modalitaetich=" & CodificaStringaScript((Request("modalitaetich") & "").Trim)
            Url &= "&modalitames=" & CodificaStringaScript((Request("modalitames") & "").Trim)

            'modalita visualizzazione tabella
            Url &= "&specopen=" & CodificaStringaScript((Request("specopen") & "").Trim)
            Url &= "&fasiaperte=" & CodificaStringaScript((Request("fasiaperte") & "").Trim)

            ' When asked, every posted form key containing "qtlt_" + product code + "_" for any
            ' component of the order is copied into the URL along with its value. For example, for
            ' product ABC a field "qtlt_ABC_3" is passed on.
            If AggiuntiviDistinta Then
                'ricavo aggiuntivi da passare
                ListaDistinte = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Request("chiaveordine"), "")
                ' A missing component list is treated as an error, with the order key added to the
                ' message, so no extra keys are appended.
                If ListaDistinte Is Nothing Then
                    Throw New Exception("er_RecuperaDistinteOrdine_" & Request("chiaveordine"))
                End If
                For Each Distinta As PWKernel.FunzioniOrdiniProduzione.DistintaOrdine In ListaDistinte
                    For Each KeyName As String In Request.Form.AllKeys
                        If (KeyName & "").Contains("qtlt_" & Distinta.CodiceProdotto & "_") Then
                            Url &= "&" & CodificaStringaScript(KeyName) & "=" & CodificaStringaScript(Request(KeyName))
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Escapes a value so it can sit inside a JavaScript string literal. Appending "" first turns a
    ''' missing request value into an empty string.
    ''' </summary>
    Private Function CodificaStringaScript(ByVal Valore As String) As String
        Return HttpUtility.JavaScriptStringEncode(Valore & "")
    End Function
End Class
