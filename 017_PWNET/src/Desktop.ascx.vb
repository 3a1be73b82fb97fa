' Manages the desktop grid of the selected tab: it builds a picker window listing widgets and
' application links not yet placed on that tab, and it writes or removes their placements in
' pw_dashboard_gri. Tab headers in the picker post back through AjaxExecute with
' azione=scegliapplicazione and an argomentotab, while each icon posts back with
' azione=salvaapplicazione plus tipooggetto and the widget or application code. The private fields
' carry the chosen tab argument, object type, object code and grid corners that the methods read.
' Each database method opens its own ODBC connection from Login.DBString, logs failures through
' Utility.LogRecord and closes the connection in its Finally block.
Imports System.IO
Imports TelnoVan.TelnoVan
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.Web.HttpServerUtility



Partial Public Class Desktop
    Inherits System.Web.UI.UserControl

    '*** Private

    Private PartenzaSelezionata As String
    ''' <summary>
    ''' Opposite corner of the selection, also "x,y"; with PartenzaSelezionata it bounds the
    ''' rectangle AggiungiWidget fills, and both are cleared only after a successful commit.
    ''' </summary>
    Private FineSelezionata As String
    ''' <summary>
    ''' Client container id that the picker window is rendered for and that every generated
    ''' AjaxExecute call targets, so postbacks reload the same window.
    ''' </summary>
    Private ContainerWindowAggiungiIcona As String
    ''' <summary>
    ''' Widget code written to OGGETTO when TipoOggetto is "widget"; in EliminaWidget it selects the
    ''' rows to delete.
    ''' </summary>
    Private Widget As String
    ''' <summary>
    ''' "widget" makes AggiungiWidget and EliminaWidget use Widget and KWIDGET; any other value is
    ''' handled as a link using Applicazione.
    ''' </summary>
    Private TipoOggetto As String
    ''' <summary>
    ''' Application code stored as OGGETTO for non-widget placements and matched by EliminaWidget
    ''' for them.
    ''' </summary>
    Private Applicazione As String
    ''' <summary>
    ''' Stored in PAGINAAPPLICAZIONE for links only; widgets get an empty page, and the picker
    ''' always sends paginaapplicazione=1.
    ''' </summary>
    Private PaginaApplicazione As String
    ''' <summary>
    ''' Selected picker tab: empty selects the "vari" tab, "widget" adds the widget list, any other
    ''' value is an argument code whose applications are listed.
    ''' </summary>
    Private ArgomentoTab As String

#Region "CreaWindowScegliApplicazione"

    ''' <summary>
    ''' Builds the picker window with one tab per argument and a grid of five icons per row, then
    ''' adds it to this control; on any exception the window is not added and the error is only
    ''' logged.
    ''' </summary>
    Private Sub CreaWindowScegliApplicazione()

        Dim Conn As New Odbc.OdbcConnection
        Dim CmdQueryWidget As Odbc.OdbcCommand
        Dim TabContainer As ControlliGrafici.Tabs
        Dim DtApplicazioni As DataTable
        Dim OdbcDataAdapter As Odbc.OdbcDataAdapter
        Dim LinksSelezionati As String
        Dim ElencoArgomenti As String
        Dim EnumeratorLinks As IEnumerator

        Try
            Dim WindowChiudi As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "WindowScegliApplicazione", True, Me.ContainerWindowAggiungiIcona)
            If LanguagePWNET.ContainsKey("scegliapplicazione") Then
                WindowChiudi.Title = LanguagePWNET("scegliapplicazione")
            Else
                WindowChiudi.Title = "scegliapplicazione"
            End If
            WindowChiudi.Height = 500
            WindowChiudi.Width = 1050
            Conn.ConnectionString = Login.DBString
            Conn.Open()

            Dim HeaderBenvenuto As Table = CreaHeaderBenvenuto()
            If Not HeaderBenvenuto Is Nothing Then WindowChiudi.Controls.Add(HeaderBenvenuto)

            'ESTRAZIONE DEGLI APP AUTORIZZATI

            Dim ElencoApp As ArrayList = Utility.GetApplication(Nothing, TelnoVan.TelnoVan.filtraMobile.tutti)
            ' Comma-joined codes of the authorized applications, used below to bind one SQL
            ' placeholder per application.
            Dim codApp As String = ""

            'ESTRAZIONE DEGLI ARGOMENTI IN TAB, CHIAMATI PAGINE NELLE CARTELLE PAGES

            ElencoArgomenti = ""
            If Not ElencoApp Is Nothing Then
                If ElencoApp.Count > 0 Then
                    For Each App As ModuloApplicazione In ElencoApp
                        codApp = codApp & App.Applicazione & ","
                        ' Keeps each argument once by wrapping both sides in commas: with
                        ' ElencoArgomenti "HR,SALES,", the test looks for ",HR," in ",HR,SALES,"
                        ' and skips the duplicate.
                        If ("," & ElencoArgomenti).IndexOf("," & App.Argomento & ",") = -1 Then ElencoArgomenti = ElencoArgomenti & App.Argomento & ","
                    Next
                End If
            End If
            If codApp.EndsWith(",") Then codApp = codApp.Substring(0, codApp.Length - 1)

            ' ODBC placeholders are positional, so one "?" is built per code: "A,B" gives
            ' {"A","B"} and "?,?". With no applications the split yields one empty string, so the
            ' query binds a single "" value.
            Dim ParametriApp() As String = codApp.Split(","c)
            Dim SegnapostiApp As String = String.Join(",", Array.ConvertAll(ParametriApp, Function(Segnaposto) "?"))

            Dim Q As String = "SELECT COUNT(*) FROM an_widget WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND (PROGRAMMA IN (" & SegnapostiApp & ") OR PROGRAMMA='')"

            CmdQueryWidget = New Odbc.OdbcCommand(Q, Conn)
            ' Parameter order must match the "?" order in Q: DITTA first, then each PROGRAMMA; the
            ' names passed here are not used for binding.
            CmdQueryWidget.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            For Each CodiceApp As String In ParametriApp
                CmdQueryWidget.Parameters.AddWithValue("@PROGRAMMA", CodiceApp)
            Next

            Dim trovato As Integer = CmdQueryWidget.ExecuteScalar

            ' A "widget" tab is added only when at least one widget row matches the company,
            ' status and application filter.
            If trovato > 0 Then
                If ElencoArgomenti.EndsWith(",") Then
                    ElencoArgomenti += "widget"
                Else
                    ElencoArgomenti += ",widget"
                End If
            End If

            TabContainer = New ControlliGrafici.Tabs(Login)
            TabContainer.ID = "TabAggiungiApplicazione"
            Dim PostBack As String = ""
            Dim Descrizione As String = ""
            ' The "vari" tab always comes first with an empty argomentotab; both branches build
            ' the same postback and differ only in whether that tab is marked selected.
            If ArgomentoTab = "" Then
                PostBack = "AjaxExecute('app=pwnetdesktop" & "&argomentotab=" & "&azione=" & "scegliapplicazione" & "&container1=" & ValoreUrlScript(Request("container1")) & "&container2=" & ValoreUrlScript(Request("container2")) & "&tabselezionato=" & TabSelezionato & "&containerdesktop=" & ContainerDesktop & "&containerwindowaggiungiicona=" & ContainerWindowAggiungiIcona & "','" & ContainerWindowAggiungiIcona & "','POST','WindowScegliApplicazione');"
                If LanguagePWNET.ContainsKey("vari") Then Descrizione = LanguagePWNET("vari") Else Descrizione = "vari"
                TabContainer.Add(PostBack, Descrizione, True, "", "")
            Else
                PostBack = "AjaxExecute('app=pwnetdesktop" & "&argomentotab=" & "&azione=" & "scegliapplicazione" & "&container1=" & ValoreUrlScript(Request("container1")) & "&container2=" & ValoreUrlScript(Request("container2")) & "&tabselezionato=" & TabSelezionato & "&containerdesktop=" & ContainerDesktop & "&containerwindowaggiungiicona=" & ContainerWindowAggiungiIcona & "','" & ContainerWindowAggiungiIcona & "','POST','WindowScegliApplicazione');"
                If LanguagePWNET.ContainsKey("vari") Then Descrizione = LanguagePWNET("vari") Else Descrizione = "vari"
                TabContainer.Add(PostBack, Descrizione, False, "", "")
            End If
            If Not ElencoArgomenti = "" Then
                Dim dctLinks As SortedList = Utility.GetArgumentsList(Conn)
                ' RemoveEmptyEntries drops the trailing comma's empty item, so "HR,widget"
                ' produces exactly two tabs.
                For Each ArgomentoCorrente As String In ElencoArgomenti.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim descArgomento As String = ArgomentoCorrente
                    PostBack = "AjaxExecute('app=pwnetdesktop" & "&argomentotab=" & ArgomentoCorrente & "&azione=" & "scegliapplicazione" & "&container1=" & ValoreUrlScript(Request("container1")) & "&container2=" & ValoreUrlScript(Request("container2")) & "&tabselezionato=" & TabSelezionato & "&containerdesktop=" & ContainerDesktop & "&containerwindowaggiungiicona=" & ContainerWindowAggiungiIcona & "','" & ContainerWindowAggiungiIcona & "','POST','WindowScegliApplicazione');"
                    ' The raw code is the default caption, kept when no translation is found for
                    ' the looked-up description.
                    Descrizione = descArgomento
                    ' Blank and "widget" arguments skip the lookup; for the others the codArgo
                    ' match is case-insensitive, and if several entries match, the last one's
                    ' lowercased descArgo wins.
                    If Not ((String.Concat(descArgomento, "").Trim() = "") OrElse (String.Concat(descArgomento, "").Trim().ToLower() = "widget")) Then
                        For Each ModuloArgomentoTab As DictionaryEntry In dctLinks
                            If (ModuloArgomentoTab.Value.codArgo & "").Trim.ToLower = String.Concat(descArgomento, "").Trim.ToLower Then
                                descArgomento = (ModuloArgomentoTab.Value.descArgo & "").Trim.ToLower
                            End If
                        Next
                    End If

                    ' The lowercased description is used as the key into the PWNET language table.
                    If LanguagePWNET.ContainsKey(descArgomento) Then Descrizione = LanguagePWNET(descArgomento)
                    If ArgomentoTab = ArgomentoCorrente Then
                        TabContainer.Add(PostBack, Descrizione, True, "", "")
                    Else
                        TabContainer.Add(PostBack, Descrizione, False, "", "")
                    End If
                Next
            End If

            ' end -- ESTRAZIONE DEGLI ARGOMENTI IN TAB, CHIAMATI PAGINE NELLE CARTELLE PAGES

            WindowChiudi.Controls.Add(TabContainer)

            'END ESTRAZIONE DEGLI APP AUTORIZZATI

            Dim TableLink As New System.Web.UI.WebControls.Table
            Dim RowLink As New System.Web.UI.WebControls.TableRow
            Dim CellLink As System.Web.UI.WebControls.TableCell

            ' Column counter shared by the widget and link sections, so links continue filling the
            ' row the widgets left partly filled.
            Dim indColumns As Integer = 0

            ' Widgets are listed only on the "widget" tab, excluding codes already placed on the
            ' current tab (CHIAVETAB), so each widget can be added to a tab once.
            If ArgomentoTab = "widget" Then
                'ESTRAZIONE DEI WIDGET NON AGGIUNTI
                Q = "SELECT * FROM an_widget WHERE " & _
                " (DITTA IS NULL OR DITTA='' OR DITTA=?)" & _
                " AND (STATO IS NULL OR STATO='')" & _
                " AND " & _
                " ((PROGRAMMA IN(" & SegnapostiApp & ")" & _
                " OR PROGRAMMA='')" & _
                " AND CODICE NOT IN" & _
                " (SELECT DISTINCT OGGETTO FROM pw_dashboard_gri WHERE TIPOOGGETTO='widget' AND CHIAVETAB=?))"
                Q = Q + ";"
                CmdQueryWidget = New Odbc.OdbcCommand(Q, Conn)
                CmdQueryWidget.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                For Each CodiceApp As String In ParametriApp
                    CmdQueryWidget.Parameters.AddWithValue("@PROGRAMMA", CodiceApp)
                Next
                ' CHIAVETAB is bound last because its "?" is the final placeholder, after DITTA
                ' and the PROGRAMMA list.
                CmdQueryWidget.Parameters.AddWithValue("@CHIAVETAB", TabSelezionato & "")
                Dim ReaderWidget As Odbc.OdbcDataReader = CmdQueryWidget.ExecuteReader
                PostBack = ""
                Dim GroupWidget As New PWKernel.FunzioniLingue(Login)
                While ReaderWidget.Read
                    ' When five cells are in the row, the row is flushed and a new one started:
                    ' seven widgets give one row of five and one of two.
                    If indColumns = 5 Then
                        indColumns = 0
                        TableLink.Rows.Add(RowLink)
                        RowLink = New Web.UI.WebControls.TableRow
                    End If
                    Dim Codice As String = ReaderWidget("CODICE")
                    ' The label is looked up with the part before the first underscore ("SALES_2"
                    ' becomes "SALES"), while the postback below still sends the full CODICE.
                    If Not String.Concat(Codice, "").Trim.IndexOf("_") = -1 Then
                        Codice = String.Concat(Codice, "").Trim.Split("_")(0).Trim
                    End If
                    Dim DescrizioneEstesa As String = GroupWidget.CalcolaDescrizioneInLingua(Conn, "an_widget", Codice, Login.Lingua, False)
                    CellLink = New Web.UI.WebControls.TableCell
                    PostBack = "AjaxExecute('app=pwnetdesktop&azione=salvaapplicazione&tipooggetto=widget&widget=" & ReaderWidget("CODICE") & "&container1=" & ValoreUrlScript(Request("container1")) & "&container2=" & ValoreUrlScript(Request("container2")) & "&tabselezionato=" & TabSelezionato & "&containerdesktop=" & ContainerDesktop & "&containerwindowaggiungiicona=" & ContainerWindowAggiungiIcona & "','" & ContainerWindowAggiungiIcona & "','POST','WindowScegliApplicazione');"
                    Dim DashboardLink As ControlliGrafici.IconWidget = Nothing
                    ' TIPO picks the icon style; any unrecognized value is shown as a line chart.
                    Select Case ReaderWidget("TIPO")
                        Case "istogramma"
                            DashboardLink = New ControlliGrafici.IconWidget(Me.Login, DescrizioneEstesa, PostBack, ControlliGrafici.IconWidget.TipoWidget.istogramma)
                        Case "linee"
                            DashboardLink = New ControlliGrafici.IconWidget(Me.Login, DescrizioneEstesa, PostBack, ControlliGrafici.IconWidget.TipoWidget.linee)
                        Case "torta"
                            DashboardLink = New ControlliGrafici.IconWidget(Me.Login, DescrizioneEstesa, PostBack, ControlliGrafici.IconWidget.TipoWidget.torta)
                        Case "tabella"
                            DashboardLink = New ControlliGrafici.IconWidget(Me.Login, DescrizioneEstesa, PostBack, ControlliGrafici.IconWidget.TipoWidget.tabella)
                        Case Else
                            DashboardLink = New ControlliGrafici.IconWidget(Me.Login, DescrizioneEstesa, PostBack, ControlliGrafici.IconWidget.TipoWidget.linee)
                    End Select
                    CellLink.Controls.Add(DashboardLink)
                    RowLink.Cells.Add(CellLink)
                    indColumns += 1
                End While
                ReaderWidget.Close()
            End If

            'ESTRAZIONE DEI LINK NON AGGIUNTI
            Q = "SELECT DISTINCT OGGETTO FROM pw_dashboard_gri" & _
            " WHERE TIPOOGGETTO='link'" & _
            " AND CHIAVETAB=?"

            Q = Q + ";"
            OdbcDataAdapter = New Odbc.OdbcDataAdapter(Q, Conn)
            OdbcDataAdapter.SelectCommand.Parameters.AddWithValue("@CHIAVETAB", TabSelezionato & "")
            DtApplicazioni = New DataTable
            OdbcDataAdapter.Fill(DtApplicazioni)
            EnumeratorLinks = DtApplicazioni.Rows.GetEnumerator
            LinksSelezionati = ""
            While EnumeratorLinks.MoveNext
                LinksSelezionati &= EnumeratorLinks.Current("OGGETTO") & ","
            End While
            ' Produces "A,B" from "A,B,"; the comma-wrapped IndexOf test below relies on the list
            ' having no trailing comma.
            If String.Concat(LinksSelezionati, "").Trim.EndsWith(",") Then
                LinksSelezionati = String.Concat(LinksSelezionati, "").Trim.TrimEnd(",").Trim
            End If
            'END

            'ESTRAZIONE DEI LINK APPARTENENTI ALL'ARGOMENTO TAB

            ElencoApp = Utility.GetApplication(ArgomentoTab, TelnoVan.TelnoVan.filtraMobile.tutti)
            If Not ElencoApp Is Nothing Then
                If ElencoApp.Count > 0 Then
                    For Each ModuloApplicazione As ModuloApplicazione In ElencoApp
                        If ("," & LinksSelezionati & ",").IndexOf("," & ModuloApplicazione.Applicazione & ",") = -1 Then
                            Dim ImmagineLink As String = ""
                            Dim DescrizioneLink As String = ""
                            If indColumns = 5 Then
                                indColumns = 0
                                TableLink.Rows.Add(RowLink)
                                RowLink = New Web.UI.WebControls.TableRow
                            End If
                            CellLink = New Web.UI.WebControls.TableCell
                            PostBack = "AjaxExecute('app=pwnetdesktop"
                            PostBack &= "&azione=salvaapplicazione"
                            PostBack &= "&tipooggetto=link"
                            PostBack &= "&applicazione=" & ModuloApplicazione.Applicazione & ""
                            PostBack &= "&paginaapplicazione=1"
                            PostBack &= "&container1=" & ValoreUrlScript(Request("container1")) & ""
                            PostBack &= "&container2=" & ValoreUrlScript(Request("container2")) & ""
                            PostBack &= "&tabselezionato=" & TabSelezionato & ""
                            PostBack &= "&containerdesktop=" & ContainerDesktop & ""
                            PostBack &= "&containerwindowaggiungiicona=" & ContainerWindowAggiungiIcona & "','" & ContainerWindowAggiungiIcona & "','POST','WindowScegliApplicazione');"
                            ImmagineLink = ModuloApplicazione.Icona
                            ' Applications without an icon fall back to the "PWNET" image.
                            If ImmagineLink = "" Then ImmagineLink = "PWNET"
                            DescrizioneLink = ModuloApplicazione.Descrizione

                            Dim hstAppDictionary As New Dictionary(Of String, String)
                            ' Mobile applications keep their dictionary under mobile\Applications;
                            ' the "title" entry keyed by the raw description supplies the
                            ' translated caption, otherwise the raw description is kept.
                            If ModuloApplicazione.Mobile Then
                                hstAppDictionary = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("mobile\Applications\" & ModuloApplicazione.Applicazione & "\Dictionary"), "title")
                            Else
                                hstAppDictionary = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications\" & ModuloApplicazione.Applicazione & "\Dictionary"), "title")
                            End If
                            If Not hstAppDictionary Is Nothing Then
                                If hstAppDictionary.ContainsKey(DescrizioneLink) Then DescrizioneLink = hstAppDictionary(DescrizioneLink)
                            End If

                            Dim App As New ControlliGrafici.Icon(Me.Login, DescrizioneLink, PostBack, ImmagineLink)

                            CellLink.Controls.Add(App)
                            RowLink.Cells.Add(CellLink)
                            TableLink.Rows.Add(RowLink)
                            indColumns += 1
                        End If
                    Next
                    TableLink.Rows.Add(RowLink)
                End If
            End If
            If indColumns > 0 Then TableLink.Rows.Add(RowLink)
            WindowChiudi.Controls.Add(TableLink)
            ' The connection is closed before the window is attached; the Finally block closes it
            ' only when an exception skipped this line.
            Conn.Close()
            Me.Controls.Add(WindowChiudi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Sub

#End Region


    '*** Private Functions

#Region "Controllo X ModuloKeyEnsemble x Modulo"

    ''' <summary>
    ''' Returns the number of enabled module rows in pw_accessi_mod with a non-empty MODULO for the
    ''' current group and user and the given program, or -1 when the query or parse fails, so
    ''' callers can tell an error from zero.
    ''' </summary>
    Private Function ControllaPresenzaModuli(ByVal DB As Odbc.OdbcConnection, ByVal Applicazione As String) As Integer
        Try
            Dim Query As String = "SELECT COUNT(*) FROM pw_accessi_mod"
            Query = Query & " WHERE GRUPPO = ? AND UTENTE = ? AND PROGRAMMA = ?"
            'query genarica senza modulo in modo da contollare sempre l'abilitato
            Query = Query & " AND MODULO <> '' AND ABILITATO = 'true'"
            Dim CMDQuery As OdbcCommand = New OdbcCommand(Query, DB)
            CMDQuery.Parameters.AddWithValue("@GRUPPO", Login.Gruppo & "")
            CMDQuery.Parameters.AddWithValue("@UTENTE", Login.Utente & "")
            CMDQuery.Parameters.AddWithValue("@PROGRAMMA", Applicazione & "")
            ' ExecuteScalar returns an Object that is converted to String for Integer.Parse; a
            ' failed parse falls into the Catch and returns -1.
            Return Integer.Parse(CMDQuery.ExecuteScalar)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


#End Region

#Region "EliminaWidget"

    ''' <summary>
    ''' Removes an object from the current tab inside one transaction; for widgets it first deletes
    ''' the widget's configuration, so a failed row delete also rolls that back.
    ''' </summary>
    Private Sub EliminaWidget()
        Dim Conn As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Conn.ConnectionString = Login.DBString
            Conn.Open()
            Tran = Conn.BeginTransaction

            ' The subquery limits deletion to tabs owned by the current company and user, and
            ' every cell of the object on that tab is removed, since the grid stores one row per
            ' cell.
            Dim CMDDelete As New Odbc.OdbcCommand("DELETE FROM pw_dashboard_gri WHERE CHIAVETAB=? AND OGGETTO=? AND CHIAVETAB IN (SELECT CHIAVE FROM pw_dashboard_tab WHERE DITTA=? AND UTENTE=?)", Conn, Tran)
            ' Parameters are added in the placeholder order CHIAVETAB, OGGETTO, DITTA, UTENTE;
            ' OGGETTO is added inside the branch so it stays second.
            CMDDelete.Parameters.AddWithValue("@CHIAVETAB", TabSelezionato & "")
            If TipoOggetto = "widget" Then
                Dim W As New PWKernel.FunzioniWidget(Login)
                Dim KWidget As Integer = 0
                ' kwidget must be a positive integer; blank, non-numeric or zero values throw,
                ' which rolls back before anything is deleted.
                If String.Concat(Request("kwidget"), "").Trim() = "" OrElse Not Int32.TryParse(Request("kwidget"), KWidget) OrElse KWidget <= 0 Then Throw New Exception(String.Concat("er_kwiget_", Request("kwidget")))
                If Not W.EliminaConfigurazione(Conn, Tran, KWidget) Then Throw New Exception(String.Concat("er_EliminaConfigurazione_", KWidget))
                CMDDelete.Parameters.AddWithValue("@OGGETTO", Widget & "")
            Else
                CMDDelete.Parameters.AddWithValue("@OGGETTO", Applicazione & "")
            End If
            CMDDelete.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CMDDelete.Parameters.AddWithValue("@UTENTE", Login.Utente & "")
            ' Deleting no rows counts as a failure, so the configuration removal above is rolled
            ' back too.
            If CMDDelete.ExecuteNonQuery <= 0 Then Throw New Exception("impossibile eliminare widget")
            Tran.Commit()
            Conn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Tran Is Nothing Then Tran.Rollback()

        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Sub

#End Region

#Region "Aggiungi Widget"
    ''' <summary>
    ''' Places the selected object on the current tab by inserting one pw_dashboard_gri row per grid
    ''' cell inside the rectangle between the two selected corners, all in one transaction.
    ''' </summary>
    Private Sub AggiungiWidget()

        Dim Conn As New Odbc.OdbcConnection
        Dim CMDQuery As Odbc.OdbcCommand
        Dim Tran As Odbc.OdbcTransaction = Nothing

        Try
            Conn.ConnectionString = Login.DBString
            Conn.Open()
            Tran = Conn.BeginTransaction

            ' Each corner must be "x,y" with integer parts; a missing comma or non-numeric part
            ' throws and the transaction is rolled back.
            Dim CoordinataX1 As Integer = PartenzaSelezionata.ToString.Split(",")(0)
            Dim CoordinataY1 As Integer = PartenzaSelezionata.ToString.Split(",")(1)
            Dim CoordinataX2 As Integer = FineSelezionata.ToString.Split(",")(0)
            Dim CoordinataY2 As Integer = FineSelezionata.ToString.Split(",")(1)
            Dim WidgetSingolo As Boolean = True
            ' The next KWIDGET is MAX+1, or 1 when the table is empty, and is shared by every cell
            ' of this widget.
            Dim Query As String = "SELECT COALESCE(MAX(KWIDGET)+1,1) FROM pw_dashboard_gri"
            CMDQuery = New Odbc.OdbcCommand(Query, Conn, Tran)
            Dim KWidget As Integer = CMDQuery.ExecuteScalar

            If KWidget <= 0 Then Throw New Exception("er_new KWidget")
            ' Rows are written top to bottom, left to right; if an end coordinate is below its
            ' start, the loop runs zero times and the commit inserts nothing.
            For Y As Integer = CoordinataY1 To CoordinataY2

                For X As Integer = CoordinataX1 To CoordinataX2
                    Query = "INSERT INTO pw_dashboard_gri (STATO,INUSE,USERINUSE,DITTA,PRGINUSE,PWUTENTE,PWPROGRAMMA,CHIAVETAB,COORDINATA,DIMENSIONE,TIPOOGGETTO,OGGETTO,PAGINAAPPLICAZIONE,KWIDGET) VALUES" & _
                    "('',0,'',?,'',?,'GestioneDesktop',?,?,?,?,?,?,?)"
                    CMDQuery = New Odbc.OdbcCommand(Query, Conn, Tran)
                    CMDQuery.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    CMDQuery.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                    CMDQuery.Parameters.AddWithValue("@CHIAVETAB", TabSelezionato & "")
                    CMDQuery.Parameters.AddWithValue("@COORDINATA", Utility.ValidateString((X & "," & Y).ToString, MatchType.Numeric) & "")
                    Dim Dimensione As String = ""
                    ' Only the first cell, the top-left corner, stores the size as "width,height";
                    ' the rest get an empty DIMENSIONE. Corners "2,1" and "3,2" give four rows,
                    ' the first with "2,2".
                    If WidgetSingolo Then
                        Dimensione = Utility.ValidateString((CoordinataX2 - CoordinataX1 + 1).ToString + "," + (CoordinataY2 - CoordinataY1 + 1).ToString, MatchType.Numeric) & ""
                        WidgetSingolo = False
                    End If
                    CMDQuery.Parameters.AddWithValue("@DIMENSIONE", Dimensione)
                    ' Widgets store their code and the new KWIDGET with no page; links store the
                    ' application code, its page and KWIDGET 0.
                    If TipoOggetto = "widget" Then
                        CMDQuery.Parameters.AddWithValue("@TIPOOGGETTO", TipoOggetto & "")
                        CMDQuery.Parameters.AddWithValue("@OGGETTO", Widget & "")
                        CMDQuery.Parameters.AddWithValue("@PAGINAAPPLICAZIONE", "")
                        CMDQuery.Parameters.AddWithValue("@KWIDGET", KWidget)
                    Else
                        CMDQuery.Parameters.AddWithValue("@TIPOOGGETTO", TipoOggetto & "")
                        CMDQuery.Parameters.AddWithValue("@OGGETTO", Applicazione & "")
                        CMDQuery.Parameters.AddWithValue("@PAGINAAPPLICAZIONE", PaginaApplicazione & "")
                        CMDQuery.Parameters.AddWithValue("@KWIDGET", 0)
                    End If
                    ' A failed insert of any cell throws, so the whole rectangle is rolled back
                    ' rather than left partly placed.
                    If CMDQuery.ExecuteNonQuery <= 0 Then Throw New Exception("impossibile caricare widget")
                Next
            Next
            Tran.Commit()
            Conn.Close()
            PartenzaSelezionata = ""
            FineSelezionata = ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Tran Is Nothing Then Tran.Rollback()

        Finally
            If Not Conn.State = ConnectionState.Closed Then Conn.Close()
        End Try
    End Sub

#End Region

End Class
