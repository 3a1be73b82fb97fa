' Renders the production scheduling view as a user control, in three parts: a toolbar, a header
' with a department picker and week navigation, and a one-week calendar for each production plant.
' Every interactive element is an AjaxExecute call that posts an azione together with the
' request's app and page, and loads the response into the container1 or container2 element named
' by the request. Row locks in pdpro00f_blkt decide which toolbar buttons appear. ModalitaScheda
' switches between Lista, where the calendar has no drag-and-drop script, and the other mode,
' where day cells become connected sortable lists backed by hidden inputs that the confirm button
' posts. Each method catches every exception and logs it through Utility.LogRecord, so a failure
' drops only that piece of output.
#Region " Imports "

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports System.Web.HttpUtility
Imports System.Net.Mail
Imports TelnoVan.TelnoVan
Imports PWKernel

#End Region

Partial Public Class Melrotro_ProgProd
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

    ''' <summary>
    ''' Current user's login data. Its SessionID is compared with the lock holder, and Utente and
    ''' Icona are used for logging and the header icon. These fields are read but never assigned in
    ''' the methods here, so they must be set before any rendering method runs.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Labels keyed by lowercase keys. Every lookup below checks ContainsKey first and falls back
    ''' to the key itself, so a missing translation shows the raw key instead of throwing.
    ''' </summary>
    Private Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Function settings stored as strings. SINCRONIZZADATI is passed to Boolean.Parse, and
    ''' REPARTIAUTORIZZATI is a comma-separated list of department codes.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)

    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Chooses the page mode. Lista gets the modify/lock buttons and a calendar without the
    ''' sortable script. Any other value gets the view/confirm buttons, the hidden inputs and the
    ''' drag-and-drop script.
    ''' </summary>
    Private ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda

#End Region

#Region "Stampa Tabella"

#Region "ToolBar"

    ''' <summary>
    ''' Builds the toolbar and appends it to the control's Controls only at the very end. An
    ''' exception anywhere, for example Boolean.Parse on a SINCRONIZZADATI value that isn't "True"
    ''' or "False", skips the Add, and the whole toolbar is missing rather than partly drawn.
    ''' </summary>
    Private Sub StampaTabella_ToolBar(ByRef DBData As System.Data.Odbc.OdbcConnection, ListaImpianti As ArrayList, PrimoGiorno As DateTime)
        Try
            Dim ToolBarTestata As New ControlliGrafici.ToolBar(Login, "toolprogramprod", False)
            ToolBarTestata.Style = ControlliGrafici.ToolBar.ToolbarStyle.Standard

            Dim Testo As String
            Dim url As String

            Dim commandcheckrecordlock As OdbcCommand
            Testo = ""
            url = ""
            ' The global sync check runs only when no department is selected. It looks for any row
            ' in the lock table that is flagged INUSE=1 with a non-empty USERINUSE, and LIMIT 0,1
            ' keeps the first one.
            If (Request.Item("repartoprod") & "").Trim = "" Then
                Dim SqlString As String
                SqlString = "SELECT  USERINUSE FROM pdpro00f_blkt WHERE USERINUSE<>'' and INUSE=1 limit 0,1"
                commandcheckrecordlock = New OdbcCommand(SqlString, DBData)
                Dim UsernameCorrentementeInUso As String = commandcheckrecordlock.ExecuteScalar & ""
                commandcheckrecordlock.Dispose()
                ' There are three outcomes. If no lock exists and sync is enabled, a sync button
                ' is shown. If another session holds the lock, a red warning button is shown
                ' instead. If the lock belongs to this session, no button appears.
                If (UsernameCorrentementeInUso & "").Trim = "" AndAlso ListaFunzioni.ContainsKey("SINCRONIZZADATI") AndAlso Boolean.Parse(ListaFunzioni("SINCRONIZZADATI")) Then
                    'Non c'è nessun record lockato, allora do la possibilità di sincronizzare
                    If Language.ContainsKey("sincronizzadati") Then
                        Testo = Language.Item("sincronizzadati")
                    Else
                        Testo = "sincronizzadati"
                    End If
                    url = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
                    url &= "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
                    url &= "&azione=sincronizzadati"
                    GeneraUrl(url, True, True, True)
                    ToolBarTestata.AddButton("AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');", "ButtonSave", Testo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key, Nothing)
                ElseIf (UsernameCorrentementeInUso & "").Trim <> "" AndAlso (UsernameCorrentementeInUso & "").Trim <> Login.SessionID AndAlso ListaFunzioni.ContainsKey("SINCRONIZZADATI") AndAlso Boolean.Parse(ListaFunzioni("SINCRONIZZADATI")) Then
                    url = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
                    url &= "&page=2"
                    url &= "&azione=informazionirecordlocksincronizza"
                    ' The lock holder's value is encrypted with the ASP.NET session id before it
                    ' goes into the query string. The informazionirecordlocksincronizza action on
                    ' page 2 receives only this encrypted form.
                    url &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, (UsernameCorrentementeInUso & "").Trim))
                    GeneraUrl(url, True, True, True)
                    If Language.ContainsKey("attenzione") Then
                        Testo = Language.Item("attenzione")
                    Else
                        Testo = "attenzione"
                    End If
                    ToolBarTestata.AddButton("AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');", "ButtonError", "<font class='RedCell'>" & Testo & "</font>", ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key, Nothing)
                End If
            End If

            Dim UsernameInUso As String = ""
            If (Request.Item("repartoprod") & "").Trim <> "" Then
                ' Looks up the lock holder for the selected department only, passing the table,
                ' the department code, PDFAM and USERINUSE to GetCodeValue. Appending "" turns a
                ' null result into an empty string, which counts as "not locked".
                UsernameInUso = Utility.GetCodeValue(DBData, "pdpro00f_blkt", (Request.Item("repartoprod") & "").Trim, "PDFAM", "USERINUSE") & ""
            End If

            If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Lista Then
                ' In list mode, a department locked by another session shows a red F3 button that
                ' opens the lock details. Otherwise the F2 button switches to modify mode and
                ' reloads container1.
                If Not UsernameInUso.Trim = "" AndAlso Not UsernameInUso = Login.SessionID Then
                    url = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
                    url &= "&page=2"
                    url &= "&azione=informazionirecordlock"
                    url &= "&usercode=" & HttpUtility.UrlEncode(Utility.SessionCryptData(Session.SessionID, UsernameInUso))
                    GeneraUrl(url, True, True, True)
                    If Language.ContainsKey("elementoinuso") Then
                        Testo = Language.Item("elementoinuso")
                    Else
                        Testo = "elementoinuso"
                    End If
                    ToolBarTestata.AddButton("AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');", "ButtonError", "<font class='RedCell'>" & Testo & "</font>", ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F3Key, Nothing)

                Else
                    url = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
                    url &= "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
                    url &= "&azione=passamodalitamodifica"
                    GeneraUrl(url, True, True, True)
                    If Language.ContainsKey("passaamodalitamodifica") Then
                        Testo = Language.Item("passaamodalitamodifica")
                    Else
                        Testo = "passaamodalitamodifica"
                    End If
                    ToolBarTestata.AddButton("AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST');", "ButtonModify", Testo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key, Nothing)
                End If
            Else
                ' Every mode other than Lista gets an F5 button that returns to view mode. It
                ' posts passamodalitavisualizza and reloads container1.
                url = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
                url &= "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
                url &= "&azione=passamodalitavisualizza"
                GeneraUrl(url, True, True, True)
                If Language.ContainsKey("passaamodalitavisualizza") Then
                    Testo = Language.Item("passaamodalitavisualizza")
                Else
                    Testo = "passaamodalitavisualizza"
                End If
                ToolBarTestata.AddButton("AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST');", "ButtonRefresh", Testo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F5Key, Nothing)

                ' The confirm button is added only when at least one plant was passed in, because
                ' its URL carries one parameter per plant per day.
                If Not ListaImpianti Is DBNull.Value AndAlso ListaImpianti IsNot Nothing AndAlso ListaImpianti.Count > 0 Then
                    If Language.ContainsKey("confermasimulazioneprogprod") Then
                        Testo = Language.Item("confermasimulazioneprogprod")
                    Else
                        Testo = "confermasimulazioneprogprod"
                    End If
                    url = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
                    url &= "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
                    url &= "&azione=confermasimulazioneprogprod"

                    url &= "&primogiorno=" & PrimoGiorno.ToString("yyyyMMdd")
                    ' The fragments '+ encodeURIComponent(...) + ' close the JavaScript string
                    ' literal that AjaxExecute('...') opens around url. The hidden field values
                    ' are therefore read in the browser when the button is clicked, not at render
                    ' time. The sospesi value comes from the element named
                    ' ClientID_HD_<department>_Sospesi.
                    url &= "&sospesi='+ encodeURIComponent($('" & Me.ClientID & "_HD_" & HttpUtility.JavaScriptStringEncode((Request.Item("repartoprod") & "").Trim) & "_Sospesi').value) + '"
                    For Each objimp As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione In ListaImpianti
                        ' Adds seven parameters per plant, for PrimoGiorno through PrimoGiorno+6,
                        ' each named <plant code>_Data<yyyyMMdd>. With two plants, the URL carries
                        ' 14 day parameters plus sospesi and primogiorno. The element ids read
                        ' here must match the HD_ hidden inputs that StampaTabella_Settimana
                        ' creates.
                        For i As Integer = 0 To 6
                            Dim strIDHidden As String = objimp.Codice & "_Data" & PrimoGiorno.AddDays(i).ToString("yyyyMMdd")
                            url &= "&" & strIDHidden & "='+ encodeURIComponent($('" & Me.ClientID & "_HD_" & strIDHidden & "').value) + '"
                        Next
                    Next
                    GeneraUrl(url, True, True, True)
                    ToolBarTestata.AddButton("AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');", "ButtonSave", Testo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F6Key, Nothing)
                End If
            End If

            ' The toolbar is added before any header or calendar content that other methods
            ' append, provided the caller renders it first.
            Me.Controls.Add(ToolBarTestata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


#End Region

#Region "Intestazione"

    ''' <summary>
    ''' Lays out the header as one row of three cells at 30%, 40% and 30%: the department picker,
    ''' the week selector and an empty spacer. Both builders return Nothing after logging an error,
    ''' and the result is added to the cell without a check.
    ''' </summary>
    Private Sub StampaTabella_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, DataSelezionata As DateTime)
        Try
            Dim TabellaContenitore As New Table
            TabellaContenitore.CssClass = "WhiteTable"
            TabellaContenitore.Width = Unit.Percentage(100)
            TabellaContenitore.CellPadding = 3
            TabellaContenitore.CellSpacing = 0

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Percentage(30)
            Cella.Controls.Add(StampaTabella_Intestazione_SelReparto(DBData, DataSelezionata))
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(40)
            Cella.Controls.Add(StampaTabella_Intestazione_SelWeek(DBData, DataSelezionata))
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(30)
            Riga.Cells.Add(Cella)
            TabellaContenitore.Rows.Add(Riga)

            Me.Controls.Add(TabellaContenitore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the title block. An icon cell spans both rows, the first row holds the page title,
    ''' and the second row holds the department search popup.
    ''' </summary>
    Private Function StampaTabella_Intestazione_SelReparto(ByRef DBData As System.Data.Odbc.OdbcConnection, DataSelezionata As DateTime) As Table
        Try
            Dim TabellaIntestazione As New Table
            TabellaIntestazione.CssClass = "WhiteTable"
            TabellaIntestazione.Width = Unit.Percentage(100)
            TabellaIntestazione.CellPadding = 3
            TabellaIntestazione.CellSpacing = 0

            Dim Riga As New TableRow

            Dim Cella As New TableCell
            Cella.RowSpan = 2
            Cella.Width = Unit.Pixel(90)
            Dim img As New HtmlGenericControl("DIV")
            img.Attributes.Add("Class", "IconDiv " + Login.Icona)
            Cella.Controls.Add(img)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.ColumnSpan = 2
            If Language.ContainsKey("intestazioneprogramprod") Then
                Cella.Text = Language("intestazioneprogramprod")
            Else
                Cella.Text = "intestazioneprogramprod"
            End If
            Riga.Cells.Add(Cella)
            TabellaIntestazione.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Pixel(100)
            If Language.ContainsKey("reparto") Then
                Cella.Text = Language("reparto")
            Else
                Cella.Text = "reparto"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Dim CercaReparti As New PopUpRicerca.PopupRicerca(Login, "RicercaCercaReparto", "an_prz_reparti", Request.Item("container2"), Login.DBAziendaString, Application, Request.Item("container3"), False, Nothing)
            CercaReparti.Width = Unit.Pixel(250)
            ' An explicit repartoprod in the request wins. Otherwise, when exactly one department
            ' is authorized, for example REPARTIAUTORIZZATI = "R01", that code is preselected.
            ' With "R01,R02" nothing is preselected.
            If (Request.Item("repartoprod") & "").Trim <> "" Then
                CercaReparti.Value = Request.Item("repartoprod")
            ElseIf ListaFunzioni.ContainsKey("REPARTIAUTORIZZATI") AndAlso ListaFunzioni("REPARTIAUTORIZZATI").ToString.Split(","c).Count = 1 Then
                CercaReparti.Value = ListaFunzioni("REPARTIAUTORIZZATI")
            End If
            ' Restricts the search to the authorized codes. "R01,R02" becomes CODICE
            ' IN('R01','R02'). With no authorized list, the filter CODICE='' is used instead.
            If ListaFunzioni.ContainsKey("REPARTIAUTORIZZATI") AndAlso (ListaFunzioni("REPARTIAUTORIZZATI") & "").Trim <> "" Then
                Dim ListaRep As String = (ListaFunzioni("REPARTIAUTORIZZATI") & "").Trim
                CercaReparti.Filter = "CODICE IN('" & ListaRep.Replace(",", "','") & "')"
            Else
                CercaReparti.Filter = "CODICE=''"
            End If
            Dim url As String = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
            url &= "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
            url &= "&azione=caricatabella"
            GeneraUrl(url, True, True, True)
            ' A change of department reloads container1 with caricatabella and passes the
            ' previously selected department as repartoold. The server side can then tell which
            ' department was left.
            CercaReparti.OnChangeValue = "AjaxExecute('" & url & "&repartoold=" & HttpUtility.UrlEncode(Request.Item("repartoprod")) & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST');"
            Cella.Controls.Add(CercaReparti)

            Riga.Cells.Add(Cella)
            TabellaIntestazione.Rows.Add(Riga)

            Return TabellaIntestazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the week navigator: a left arrow, a label for the week, and a right arrow.
    ''' </summary>
    Private Function StampaTabella_Intestazione_SelWeek(ByRef DBData As System.Data.Odbc.OdbcConnection, DataSelezionata As DateTime) As Table
        Try
            Dim TabellaSelWeek As New Table
            TabellaSelWeek.CssClass = "WhiteTable"
            TabellaSelWeek.Width = Unit.Percentage(100)
            TabellaSelWeek.CellPadding = 3
            TabellaSelWeek.CellSpacing = 0

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center
            Dim BHPrec As New HtmlInputButton
            BHPrec.Attributes.Add("class", "IconDivSmall ArrowLeft")
            Dim url As String = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
            url &= "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
            url &= "&azione=caricatabella"
            ' The previous-week link moves DataSelezionata back 7 days and sends the result as
            ' separate anno, mese and giorno values. AddDays handles month and year rollover, so a
            ' date early in January yields the previous December's year and month.
            url &= "&anno=" & DataSelezionata.AddDays(-7).Year
            url &= "&mese=" & DataSelezionata.AddDays(-7).Month
            url &= "&giorno=" & DataSelezionata.AddDays(-7).Day
            ' This call passes False as the third flag to GeneraUrl, while the toolbar and
            ' department links pass True. Keep the flags as they are when editing these links.
            GeneraUrl(url, True, False, True)

            ' The extra arguments null and false are passed only by the week arrows. Other
            ' AjaxExecute calls in this control pass three arguments.
            BHPrec.Attributes.Add("onclick", "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST',null,false);")

            Cella.Controls.Add(BHPrec)

            Dim Label As New Label
            Label.CssClass = "BoldBlueCell"
            Label.Width = Unit.Pixel(200)
            ' The label text comes from Utility's week helpers: the week number of
            ' DataSelezionata, then the first and last day of that week in dd/MM/yyyy format. Any
            ' date inside the week therefore gives the same label.
            Label.Text &= "set " & Utility.WeekOfYear(DataSelezionata) & " dal " & Utility.FirstDayOfWeek(DataSelezionata).ToString("dd/MM/yyyy") & " al " & Utility.LastDayOfWeek(DataSelezionata).ToString("dd/MM/yyyy")
            Label.Text &= " "
            Cella.Controls.Add(Label)


            Dim BHSucc As New HtmlInputButton
            BHSucc.Attributes.Add("class", "IconDivSmall ArrowRight")
            url = "app=" & HttpUtility.UrlEncode(Request.Item("app"))
            url &= "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
            url &= "&azione=caricatabella"
            ' The next-week link mirrors the previous one with +7 days, so repeated clicks step
            ' through consecutive weeks from whatever day was originally selected.
            url &= "&anno=" & DataSelezionata.AddDays(7).Year
            url &= "&mese=" & DataSelezionata.AddDays(7).Month
            url &= "&giorno=" & DataSelezionata.AddDays(7).Day
            GeneraUrl(url, True, False, True)
            BHSucc.Attributes.Add("onclick", "AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST',null,false);")

            Cella.Controls.Add(BHSucc)

            Riga.Cells.Add(Cella)

            TabellaSelWeek.Rows.Add(Riga)

            Return TabellaSelWeek
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Settimana"

    ''' <summary>
    ''' Builds one plant's weekly calendar. The rows are a title row with code and description
    ''' spanning seven columns, a Monday-to-Sunday label row, and one row of seven day cells. In
    ''' non-Lista mode it also appends hidden inputs and the drag-and-drop script to the control's
    ''' Controls.
    ''' </summary>
    Private Function StampaTabella_Settimana(ByRef DBData As System.Data.Odbc.OdbcConnection, DataSelezionata As DateTime, ListaFestivita As ArrayList, ObjImpianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione) As Table
        Try
            Dim TabellaCalendario As New Table
            TabellaCalendario.Width = Unit.Percentage(100)

            TabellaCalendario.CssClass = "calendario"
            TabellaCalendario.CellPadding = 0
            TabellaCalendario.CellSpacing = 0

            'Giorno Iniziale
            Dim DataPerciclo As DateTime = Utility.FirstDayOfWeek(DataSelezionata)

            ' GiornoCorrente starts at the first day of the week that contains DataSelezionata.
            Dim GiornoCorrente As DateTime = DataPerciclo
            Dim ListaId As String = ""
            Dim ListaCalcolabile As String = ""
            ' Hashtable is a SortedList, despite its name. After the day cells are filled, it is
            ' looked up by element id to seed the hidden inputs. SospesoList is passed to each day
            ' call but not read here.
            Dim Hashtable As New SortedList
            Dim SospesoList As New Hashtable

            Dim Riga As New TableRow
            Dim Cella As TableCell

            Cella = New TableCell
            Cella.ColumnSpan = 7
            Cella.CssClass = "BlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Left
            Cella.Text = ObjImpianto.Codice & " - " & ObjImpianto.Descrizione
            Riga.Cells.Add(Cella)
            TabellaCalendario.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            ' Each of the seven columns is 14% wide, for 98% in total.
            Cella.Width = Unit.Percentage(14)
            Cella.CssClass = "BlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("lunedi") Then
                Cella.Text = Language("lunedi")
            Else
                Cella.Text = "lunedi"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            Cella.CssClass = "BlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("martedi") Then
                Cella.Text = Language("martedi")
            Else
                Cella.Text = "martedi"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            Cella.CssClass = "BlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("mercoledi") Then
                Cella.Text = Language("mercoledi")
            Else
                Cella.Text = "mercoledi"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            Cella.CssClass = "BlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("giovedi") Then
                Cella.Text = Language("giovedi")
            Else
                Cella.Text = "giovedi"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            Cella.CssClass = "BlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("venerdi") Then
                Cella.Text = Language("venerdi")
            Else
                Cella.Text = "venerdi"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            Cella.CssClass = "BlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("sabato") Then
                Cella.Text = Language("sabato")
            Else
                Cella.Text = "sabato"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            Cella.CssClass = "BlueCell"
            Cella.HorizontalAlign = HorizontalAlign.Left
            If Language.ContainsKey("domenica") Then
                Cella.Text = Language("domenica")
            Else
                Cella.Text = "domenica"
            End If
            Riga.Cells.Add(Cella)
            TabellaCalendario.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            ' All seven day calls receive the same GiornoCorrente, SospesoList, ListaId, Hashtable
            ' and ListaCalcolabile variables. Afterwards ListaId is read as a comma-separated list
            ' of element ids, and ListaCalcolabile as a comma-separated list passed to
            ' ControllaValiditaSpostamento.
            StampaTabella_Settimana_Giorno(DBData, Cella, GiornoCorrente, SospesoList, ListaFestivita, ListaId, ObjImpianto, Hashtable, ListaCalcolabile)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            StampaTabella_Settimana_Giorno(DBData, Cella, GiornoCorrente, SospesoList, ListaFestivita, ListaId, ObjImpianto, Hashtable, ListaCalcolabile)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            StampaTabella_Settimana_Giorno(DBData, Cella, GiornoCorrente, SospesoList, ListaFestivita, ListaId, ObjImpianto, Hashtable, ListaCalcolabile)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            StampaTabella_Settimana_Giorno(DBData, Cella, GiornoCorrente, SospesoList, ListaFestivita, ListaId, ObjImpianto, Hashtable, ListaCalcolabile)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            StampaTabella_Settimana_Giorno(DBData, Cella, GiornoCorrente, SospesoList, ListaFestivita, ListaId, ObjImpianto, Hashtable, ListaCalcolabile)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            StampaTabella_Settimana_Giorno(DBData, Cella, GiornoCorrente, SospesoList, ListaFestivita, ListaId, ObjImpianto, Hashtable, ListaCalcolabile)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(14)
            StampaTabella_Settimana_Giorno(DBData, Cella, GiornoCorrente, SospesoList, ListaFestivita, ListaId, ObjImpianto, Hashtable, ListaCalcolabile)
            Riga.Cells.Add(Cella)



            TabellaCalendario.Rows.Add(Riga)

            ' Removes trailing commas so that ListaCalcolabile is embedded in the script as a
            ' clean comma-separated list.
            If ListaCalcolabile.EndsWith(",") Then ListaCalcolabile = ListaCalcolabile.TrimEnd(","c)

            ' The sortable script and the hidden inputs exist only outside Lista mode. In list
            ' mode the calendar has no client-side hook for moving orders.
            If ModalitaScheda <> TelnoVan.TelnoVan.ModalitaScheda.Lista Then
                Dim ScriptInit As New HtmlGenericControl("script")
                ScriptInit.InnerHtml = "j(function() {j('"
                Dim HDConnectWith As String = ""

                Dim VidConnectWith As String = ""


                ' For each id, this builds three things: a jQuery selector entry #<ClientID>_<id>,
                ' the list's client id in HDConnectWith, and a hidden input HD_<id> whose client
                ' id goes into VidConnectWith. The script assumes each client id is the control's
                ' ClientID, an underscore, then the ID.
                For Each value As String In ListaId.Split(","c)
                    ScriptInit.InnerHtml &= "#" & Me.ClientID & "_" & value & ","
                    If value <> "" Then
                        HDConnectWith &= Me.ClientID & "_" & value & ","
                        Dim HiddenDatetime As New HtmlInputHidden
                        HiddenDatetime.ID = "HD_" & value
                        VidConnectWith &= Me.ClientID & "_" & HiddenDatetime.ID & ","
                        ' Hidden inputs start from the values the day cells stored in Hashtable
                        ' under the same id. An id without an entry gets an empty value.
                        If Hashtable.ContainsKey(value) Then
                            HiddenDatetime.Value = CStr(Hashtable.Item(value))
                        Else
                            HiddenDatetime.Value = ""
                        End If
                        Me.Controls.Add(HiddenDatetime)
                    End If
                Next

                ' url here is a complete AjaxExecute(...) statement, not a query string. It is
                ' pasted into beforeStop and reports impiantononvalido in container2 after a
                ' rejected drop.
                Dim url As String = "AjaxExecute('app=" & HttpUtility.UrlEncode(Request.Item("app"))
                url &= "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
                url &= "&azione=impiantononvalido"
                url &= "&informazioni=at_impiantononvalido"
                GeneraUrl(url, True, True, False)
                url &= "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"

                ' Removes the final comma of the selector list before closing the jQuery selector
                ' string.
                If ScriptInit.InnerHtml.EndsWith(",") Then ScriptInit.InnerHtml = ScriptInit.InnerHtml.Remove(ScriptInit.InnerHtml.Length - 1, 1)
                ' Attaches the sortable widget to every collected list and connects it with all
                ' elements of class dragprogprod, so orders can be dragged between days and
                ' plants. In beforeStop, ControllaValiditaSpostamento checks the target against
                ' ListaCalcolabile. If the check returns false, the drop is cancelled and the
                ' invalid-plant message is posted. In receive and stop, SpostaProgrammazioneOrdine
                ' is given the list ids and hidden-input ids so it can update the hidden values
                ' that the toolbar's confirm button later sends.
                ScriptInit.InnerHtml &= "').sortable({connectWith: '.dragprogprod',receive: function (event, ui) {SpostaProgrammazioneOrdine(this.id,ui.item.context.id,'" & HDConnectWith.TrimEnd(","c) & "','" & VidConnectWith.TrimEnd(","c) & "');CambiaDescUL('calendario',ui.item.context.id,'','" & HDConnectWith.TrimEnd(","c) & "');}, beforeStop: function (event, ui) { if(ControllaValiditaSpostamento(j(ui.helper).parent().attr('id'),ui.item.context.id,'" & ListaCalcolabile & "')==false){j(this).sortable('cancel');" & url & "}}, stop: function (event, ui) {SpostaProgrammazioneOrdine(this.id,ui.item.context.id,'" & HDConnectWith.TrimEnd(","c) & "','" & VidConnectWith.TrimEnd(","c) & "');}     })});"
                Me.Controls.Add(ScriptInit)

            End If

            ' The calendar table is returned for the caller to place, while the script and hidden
            ' inputs have already been added directly to this control. A caller that drops the
            ' table still leaves them on the page.
            Return TabellaCalendario
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region


#End Region

End Class
