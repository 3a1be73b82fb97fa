' Renders the notification panel of the desktop control: a clickable title block, a search box
' with its button, and then up to four groups of notifications (overdue, today, tomorrow, others)
' read from the given database. CentroNotifiche runs one query per group through GeneraSqlRicerca
' with the trimmed cercanotifica request value. It hands each non-empty result's row enumerator to
' CentroNotifiche_RigheDati, which lays the rows out inside a ScrollTable. That method calls
' CentroNotifiche_RigheDati_CascadeMenu once per row to append an action button and its pop-up
' menu. Every click is an AjaxExecute call that posts to this page and reloads the container1 or
' container2 region named in the current request.
Imports PWNET.Extension.desktop
Imports ControlliGrafici
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports PWKernel.PWDatabase
Imports PWKernel
Imports PWNET.Extension.PWMessaggi
Imports PWPasswordManager.PWPasswordManager
Imports PWNET.Extension
Imports System.Web.UI.WebControls
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI.HtmlControls


Partial Public Class Desktop
    Inherits System.Web.UI.UserControl

#Region "CentroNotifiche"
    ''' <summary>
    ''' Builds two top-level tables in order. The title table is added to Controls at once, while
    ''' the filter table collects the search row and every group and is added only at the end. An
    ''' exception partway through therefore leaves only the title on screen; the exception is
    ''' logged, not rethrown.
    ''' </summary>
    Private Sub CentroNotifiche(ByRef DBData As System.Data.Odbc.OdbcConnection)
        Try
            ' Holds the onclick script of the search button, built piece by piece below.
            Dim DestroyFunction As String = ""

            Dim TableNotifiche As New Web.UI.WebControls.Table
            TableNotifiche.CellSpacing = 0
            TableNotifiche.CellPadding = 0
            TableNotifiche.CssClass = "BloccoNotifiche"
            ' Inline border-collapse:initial on the title table.
            TableNotifiche.Attributes.Add("style", "border-collapse:initial;")
            'dimensioni della tabella
            TableNotifiche.Width = Unit.Percentage(100)

            '-----------------------------
            Dim RowNotifiche As New TableRow
            Dim CellNotifiche As New TableHeaderCell

            ' LinkCell styles the whole title cell as clickable, since the onclick below is
            ' attached to the cell itself and not to a link inside it.
            CellNotifiche.CssClass = "HeaderTitle Header LinkCell"
            'dimensioni della cella
            CellNotifiche.ColumnSpan = 2

            ' Query string for the full notification list. It is reused as the click target of the
            ' overdue, today and tomorrow headings, so changing it changes all four links at once.
            Dim StrUrlWindowInfo As String = ""

            'link di view all notifications
            StrUrlWindowInfo = "app=" & HttpUtility.UrlEncode(Request("app"))
            ' UrlEncode keeps app and page intact in the query string even when they contain
            ' characters such as & or =.
            StrUrlWindowInfo &= "&page=" & HttpUtility.UrlEncode(Request("page"))
            StrUrlWindowInfo &= "&azione=viewallnotifications"
            StrUrlWindowInfo &= "&provenienza=windowinfo"
            ' GeneraUrl is applied to the finished query string before it is placed in any script.
            GeneraUrl(StrUrlWindowInfo)

            ' The query string sits inside single quotes in the script, and the target container
            ' name is JavaScript-escaped so that a quote in it cannot end the string literal. The
            ' list loads into container2.
            CellNotifiche.Attributes.Add("onclick", "AjaxExecute('" & StrUrlWindowInfo & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")

            ' Captions are looked up in LanguagePWNET by key, and the key itself is shown when no
            ' translation exists. The same pattern repeats for every caption in this file.
            If LanguagePWNET.ContainsKey("centronotifiche") Then
                CellNotifiche.Text = LanguagePWNET("centronotifiche")
            Else
                CellNotifiche.Text = "centronotifiche"
            End If

            RowNotifiche.Cells.Add(CellNotifiche)
            TableNotifiche.Rows.Add(RowNotifiche)
            '-----------------------------------------------
            'aggiunta riga con filtro
            Me.Controls.Add(TableNotifiche)
            '-----------------------------------------------
            Dim TableNotifiche_Filtro As New Web.UI.WebControls.Table
            TableNotifiche_Filtro.CellPadding = 0
            TableNotifiche_Filtro.CellSpacing = 0
            TableNotifiche_Filtro.CssClass = "ElencoApplicazioniDashBoard"

            Dim RowNotifiche_Filtro As New TableRow

            Dim CellNotifiche_Filtro As New TableCell
            CellNotifiche_Filtro.CssClass = "BordoBottom27"
            CellNotifiche_Filtro.Attributes.Add("style", "padding-left:5px")

            'dimensioni della cella
            CellNotifiche_Filtro.ColumnSpan = 2

            'aggiunta del txtbox di ricerca
            Dim TxtNotifiche_Filtro As New Web.UI.WebControls.TextBox
            ' The fixed ID matters: the search button's script finds this box on the client as
            ' this control's ClientID, an underscore and FindNotifica.
            TxtNotifiche_Filtro.ID = "FindNotifica"
            ' String.Concat with an empty string turns a missing request value into "", so the box
            ' is refilled only when a search was submitted and the previous search text stays
            ' visible after reload.
            If String.Concat(Request("cercanotifica"), "") <> "" Then
                TxtNotifiche_Filtro.Text = Request("cercanotifica")
            End If
            TxtNotifiche_Filtro.Width = Unit.Percentage(95)
            TxtNotifiche_Filtro.CssClass = "InputWhite"
            CellNotifiche_Filtro.Controls.Add(TxtNotifiche_Filtro)
            RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)

            CellNotifiche_Filtro = New TableCell
            CellNotifiche_Filtro.CssClass = "BordoBottom27"

            'aggiunta del bottone di ricerca
            Dim ButtonNotifiche_Filtro As New HtmlInputButton
            ' ButtonSearch is the CSS class that draws the button, so it is set as a plain
            ' attribute on this HtmlInputButton.
            ButtonNotifiche_Filtro.Attributes.Add("class", "ButtonSearch")
            ButtonNotifiche_Filtro.ID = "SearchNotify"
            'associo la funzione java script al click
            DestroyFunction = "AjaxExecute('app=pwnetdesktop"
            DestroyFunction &= "&container1=" & HttpUtility.UrlEncode(Request("container1"))
            DestroyFunction &= "&container2=" & HttpUtility.UrlEncode(Request("container2"))
            DestroyFunction &= "&azione=bloccoricerca"
            ' The search text is read in the browser at click time, not at render time. The
            ' generated script closes the string literal, appends encodeURIComponent of the box's
            ' value and reopens it, so typing abc def posts cercanotifica=abc%20def.
            DestroyFunction &= "&cercanotifica='+encodeURIComponent($('" & Me.ClientID & "_FindNotifica').value)+'"
            DestroyFunction &= "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            ButtonNotifiche_Filtro.Attributes.Add("onclick", DestroyFunction)

            CellNotifiche_Filtro.Controls.Add(ButtonNotifiche_Filtro)

            RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)

            TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)
            '-------------------------------------------------------
            'estrazione delle notifiche giornaliere
            '-------------------------------------------------------
            Dim StrSQL As String = ""

            'array di stringhe contenenti rispettivamente:
            'chiave notifica
            'programma sorgente
            'link da aprire (lanciabile con una call ajax tramite apriprogramma.aspx)
            'testo della notifica

            Dim Command As OdbcDataAdapter
            ' Ds and Command are replaced with fresh objects for each group, so rows from an
            ' earlier group are never carried into the next one.
            Dim Ds As DataTable

            ' Row enumerator of the current group's DataTable. CentroNotifiche_RigheDati advances
            ' it to the end, so it is taken again from the new table before every group.
            Dim ArrDati As System.Collections.IEnumerator


            '--------------------------------------------------------
            '--------------------------------------------------------
            ' notifiche precedenti
            '--------------------------------------------------------
            '--------------------------------------------------------
            StrSQL = GeneraSqlRicerca(String.Concat(Request("cercanotifica"), "").Trim, "scadute")

            '-------------------------------------------------------
            ' ESTRAZIONE DEI DATI
            '-------------------------------------------------------
            Command = New OdbcDataAdapter(StrSQL, DBData)
            Ds = New DataTable
            ' Fill runs the group's query and copies all result rows into Ds, and the row count is
            ' then taken from that table.
            Command.Fill(Ds)
            'carico il datareader
            ArrDati = Ds.Rows.GetEnumerator


            ' A group with no rows adds nothing at all, neither heading nor body.
            If Ds.Rows.Count > 0 Then
                '-------------------------------------------------------
                'primo RowDati
                '-------------------------------------------------------
                RowNotifiche_Filtro = New TableRow
                ' The grey, bold, centred row is the group heading; the row after it carries the
                ' group's data.
                RowNotifiche_Filtro.Attributes.Add("style", "background-color: lightgrey;font-weight: bold;text-align: center;")
                CellNotifiche_Filtro = New TableCell
                CellNotifiche_Filtro.ColumnSpan = 3
                CellNotifiche_Filtro.CssClass = "LinkCell"
                If LanguagePWNET.ContainsKey("scadute") Then
                    CellNotifiche_Filtro.Text = LanguagePWNET("scadute")
                Else
                    CellNotifiche_Filtro.Text = "scadute"
                End If
                ' Clicking the overdue heading opens the same full notification list as the title.
                CellNotifiche_Filtro.Attributes.Add("onclick", "AjaxExecute('" & StrUrlWindowInfo & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)
                TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)

                '-------------------------------------------------------
                'riga dati
                '-------------------------------------------------------
                RowNotifiche_Filtro = New TableRow
                CellNotifiche_Filtro = New TableCell
                'dimensioni della cella
                CellNotifiche_Filtro.ColumnSpan = 3

                ' Fills this cell with a ScrollTable listing the group's rows. The group key
                ' chosen here also selects column widths and the date format there.
                Call CentroNotifiche_RigheDati(CellNotifiche_Filtro, ArrDati, "scadute")

                RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)
                TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)
            End If

            '--------------------------------------------------------
            '--------------------------------------------------------
            ' notifiche oggi
            '--------------------------------------------------------
            '--------------------------------------------------------
            StrSQL = GeneraSqlRicerca(String.Concat(Request("cercanotifica"), "").Trim, "oggi")

            '-------------------------------------------------------
            ' ESTRAZIONE DEI DATI
            '-------------------------------------------------------
            Command = New OdbcDataAdapter(StrSQL, DBData)
            Ds = New DataTable
            Command.Fill(Ds)
            'carico il datareader
            ArrDati = Ds.Rows.GetEnumerator


            If Ds.Rows.Count > 0 Then

                '-------------------------------------------------------
                'primo RowDati
                '-------------------------------------------------------
                RowNotifiche_Filtro = New TableRow
                ' Same heading style as the overdue group.
                RowNotifiche_Filtro.Attributes.Add("style", "background-color: lightgrey;font-weight: bold;text-align: center;")

                CellNotifiche_Filtro = New TableCell
                CellNotifiche_Filtro.ColumnSpan = 3
                CellNotifiche_Filtro.CssClass = "LinkCell"
                If LanguagePWNET.ContainsKey("oggi") Then
                    CellNotifiche_Filtro.Text = LanguagePWNET("oggi")
                Else
                    CellNotifiche_Filtro.Text = "oggi"
                End If
                ' The today heading also opens the full list.
                CellNotifiche_Filtro.Attributes.Add("onclick", "AjaxExecute('" & StrUrlWindowInfo & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)
                TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)
                '-------------------------------------------------------
                'riga dati
                '-------------------------------------------------------
                RowNotifiche_Filtro = New TableRow
                CellNotifiche_Filtro = New TableCell
                'dimensioni della cella
                CellNotifiche_Filtro.ColumnSpan = 3

                ' With key "oggi" the rows show only the time of day.
                Call CentroNotifiche_RigheDati(CellNotifiche_Filtro, ArrDati, "oggi")

                RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)
                TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)
            End If


            '--------------------------------------------------------
            '--------------------------------------------------------
            ' notifiche DOMANI
            '--------------------------------------------------------
            '--------------------------------------------------------
            StrSQL = GeneraSqlRicerca(String.Concat(Request("cercanotifica"), "").Trim, "domani")

            '-------------------------------------------------------
            ' ESTRAZIONE DEI DATI
            '-------------------------------------------------------
            Command = New OdbcDataAdapter(StrSQL, DBData)
            Ds = New DataTable
            Command.Fill(Ds)
            'carico il datareader
            ArrDati = Ds.Rows.GetEnumerator


            If Ds.Rows.Count > 0 Then

                '-------------------------------------------------------
                'primo RowDati
                '-------------------------------------------------------
                RowNotifiche_Filtro = New TableRow
                RowNotifiche_Filtro.Attributes.Add("style", "background-color: lightgrey;font-weight: bold;text-align: center;")
                CellNotifiche_Filtro = New TableCell
                CellNotifiche_Filtro.ColumnSpan = 3
                CellNotifiche_Filtro.CssClass = "LinkCell"
                If LanguagePWNET.ContainsKey("domani") Then
                    CellNotifiche_Filtro.Text = LanguagePWNET("domani")
                Else
                    CellNotifiche_Filtro.Text = "domani"
                End If
                ' The tomorrow heading also opens the full list.
                CellNotifiche_Filtro.Attributes.Add("onclick", "AjaxExecute('" & StrUrlWindowInfo & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)
                TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)

                '-------------------------------------------------------
                'riga dati
                '-------------------------------------------------------
                RowNotifiche_Filtro = New TableRow
                CellNotifiche_Filtro = New TableCell
                'dimensioni della cella
                CellNotifiche_Filtro.ColumnSpan = 3

                ' With key "domani" the rows use the same narrow time-only layout as today.
                Call CentroNotifiche_RigheDati(CellNotifiche_Filtro, ArrDati, "domani")

                RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)
                TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)
            End If

            '--------------------------------------
            ' ALTRE NOTIFICHE
            '--------------------------------------
            StrSQL = GeneraSqlRicerca(String.Concat(Request("cercanotifica"), "").Trim, "altre")

            '-------------------------------------------------------
            ' ESTRAZIONE DEI DATI
            '-------------------------------------------------------
            Command = New OdbcDataAdapter(StrSQL, DBData)
            Ds = New DataTable
            Command.Fill(Ds)
            'carico il datareader
            ArrDati = Ds.Rows.GetEnumerator


            ' Last group, rendered collapsed; it appears only when its query returns rows.
            If Ds.Rows.Count > 0 Then
                '-------------------------------------------------------
                'primo RowDati
                '-------------------------------------------------------
                RowNotifiche_Filtro = New TableRow
                RowNotifiche_Filtro.Attributes.Add("style", "background-color: lightgrey;font-weight: bold;text-align: center;")
                CellNotifiche_Filtro = New TableCell
                'dimensioni della cella
                CellNotifiche_Filtro.ColumnSpan = 3
                If LanguagePWNET.ContainsKey("altre") Then
                    CellNotifiche_Filtro.Text = LanguagePWNET("altre")
                Else
                    CellNotifiche_Filtro.Text = "altre"
                End If
                'nascondi / mostra table
                CellNotifiche_Filtro.Attributes.Add("onclick", "if($('" & Me.ClientID & "_RowAltre').style.display=='none'){$('" & Me.ClientID & "_RowAltre').show();}else{$('" & Me.ClientID & "_RowAltre').hide();} ")
                RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)
                TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)

                '-------------------------------------------------------
                'riga dati
                '-------------------------------------------------------
                RowNotifiche_Filtro = New TableRow
                ' RowAltre is the ID the toggle script above looks up, prefixed by this control's
                ' ClientID.
                RowNotifiche_Filtro.ID = "RowAltre"
                ' The other notifications start hidden, so only the overdue, today and tomorrow
                ' groups are open on first render.
                RowNotifiche_Filtro.Attributes.Add("style", "display:none")
                CellNotifiche_Filtro = New TableCell
                'dimensioni della cella
                CellNotifiche_Filtro.ColumnSpan = 3
                CellNotifiche_Filtro.CssClass = "Cella"

                ' The "altre" key falls into the wide date layout, so these rows show the full
                ' date.
                Call CentroNotifiche_RigheDati(CellNotifiche_Filtro, ArrDati, "altre")

                RowNotifiche_Filtro.Cells.Add(CellNotifiche_Filtro)
                TableNotifiche_Filtro.Rows.Add(RowNotifiche_Filtro)
            End If

            ' The filter table is added only after all four groups are built, so it appears below
            ' the title table.
            Me.Controls.Add(TableNotifiche_Filtro)


        Catch ex As Exception
            ' Errors are logged with the current user and swallowed, so the rest of the desktop
            ' still renders.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
#Region "funzioni"

#Region "Creazione Vera e propria delle Lista notifiche di un certo tipo"
    ''' <summary>
    ''' Genera la creazione delle righe di un certo tipo .. da aggiungere in un blocco 
    ''' </summary>
    ''' <param name="CellPrincipale"></param>
    ''' <param name="RigheDati"></param>
    ''' <param name="StrPrimaRiga">stringa che definisce il tipo di notifica .. scadute, per oggi, altre, future </param>
    ''' <remarks></remarks>
    Private Sub CentroNotifiche_RigheDati(ByRef CellPrincipale As TableCell, ByRef RigheDati As IEnumerator, ByVal StrPrimaRiga As String)
        ' Consumes RigheDati from its current position to the end and makes one three-cell row per
        ' notification: title, date or time, and the action cell from
        ' CentroNotifiche_RigheDati_CascadeMenu. The widths fill the row in both layouts, 78+20+2
        ' for today and tomorrow and 58+40+2 for the rest, where the wider middle column also
        ' holds the day. The finished table becomes the body of a ScrollTable, which is added to
        ' CellPrincipale only after the loop. An error while building rows therefore leaves the
        ' cell empty and is only logged.
        Try
            Dim ST As ScrollTable

            ' The ScrollTable ID includes the group key, for example Notifiche_oggiScroll, so the
            ' four groups on one page get distinct IDs.
            St = New ScrollTable(Login, Me.ClientID, "Notifiche_" + StrPrimaRiga + "Scroll", 87, True, 0)

            Dim NotificheTable As New Table
            NotificheTable.Width = Unit.Percentage(100)
            NotificheTable.CssClass = "ElencoApplicazioniDashBoard"
            ' The inner table collapses its borders, while the title table uses
            ' border-collapse:initial.
            NotificheTable.Attributes.Add("style", "border-collapse:collapse")

            '-------------------------------------------------------
            'rowdati
            '-------------------------------------------------------
            Dim RowNotifiche As New TableRow
            Dim CellNotifiche As New TableCell
            ' Base link for the detail view of one notification. The current cercanotifica value
            ' travels with it, and each row appends its own key below.
            Dim StrUrlWindowInfo As String = ""
            'link di cella Notifiche
            StrUrlWindowInfo = "app=" & HttpUtility.UrlEncode(Request("app"))
            StrUrlWindowInfo &= "&page=" & HttpUtility.UrlEncode(Request("page"))
            StrUrlWindowInfo &= "&azione=infonotifica"
            StrUrlWindowInfo &= "&cercanotifica=" & HttpUtility.UrlEncode(Request("cercanotifica"))
            StrUrlWindowInfo &= "&provenienza=windowinfo"
            ' GeneraUrl is applied once here; the per-row combochiaveprog suffix is appended
            ' afterwards.
            GeneraUrl(StrUrlWindowInfo)
            '-------------------------------------------------------
            Do Until RigheDati.MoveNext = False

                '-------------------------------------------------------
                'rowdati
                '-------------------------------------------------------
                RowNotifiche = New TableRow
                ' MoveNext returns False once it passes the last row, so the loop runs once per
                ' DataRow. Current is read late-bound by column name.
                CellNotifiche = New TableCell
                ' The posted key is CHIAVE, a hyphen and PROGRAMMAORIGINE, so key 42 from program
                ' ABC posts combochiaveprog=42-ABC. The detail view loads into container2.
                CellNotifiche.Attributes.Add("onclick", "AjaxExecute('" & StrUrlWindowInfo & "&combochiaveprog=" & RigheDati.Current("CHIAVE") & "-" & RigheDati.Current("PROGRAMMAORIGINE") & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")

                ' Time-only groups give the title 78% of the row; the other groups give it 58%,
                ' leaving room for a full date.
                Select Case StrPrimaRiga
                    Case "oggi", "domani"
                        CellNotifiche.Width = Unit.Percentage(78)
                    Case Else
                        CellNotifiche.Width = Unit.Percentage(58)
                End Select

                ' textTruncate is the CSS class on the title cell, matching the app-name cells in
                ' the other file.
                CellNotifiche.CssClass = "textTruncate"
                CellNotifiche.HorizontalAlign = HorizontalAlign.Left
                ' Concatenating "" turns DBNull into an empty string before Trim, so a null title
                ' shows as a non-breaking space instead of raising. Real titles are HTML-encoded
                ' before being placed in the cell.
                If (RigheDati.Current("TITOLONOTIFICA") & "").trim <> "" Then
                    CellNotifiche.Text &= HttpUtility.HtmlEncode((RigheDati.Current("TITOLONOTIFICA") & "").trim)
                Else
                    CellNotifiche.Text &= "&nbsp "
                End If

                RowNotifiche.Cells.Add(CellNotifiche)
                '-------------------------------------------------------
                CellNotifiche = New TableCell
                CellNotifiche.Attributes.Add("onclick", "AjaxExecute('" & StrUrlWindowInfo & "&combochiaveprog=" & RigheDati.Current("CHIAVE") & "-" & RigheDati.Current("PROGRAMMAORIGINE") & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                ' The date cell gets an ID of CellData_ followed by CHIAVE, for example
                ' CellData_42.
                CellNotifiche.ID = "CellData_" & RigheDati.Current("CHIAVE")
                CellNotifiche.HorizontalAlign = HorizontalAlign.Left
                Select Case StrPrimaRiga
                    Case "oggi", "domani"
                        CellNotifiche.Width = Unit.Percentage(20)
                        ' Nothing and DBNull are both checked before parsing. Today and tomorrow
                        ' show only the time, for example 14:05:09, because the group heading
                        ' already names the day.
                        If RigheDati.Current("DATAORANOTIFICA") IsNot Nothing AndAlso RigheDati.Current("DATAORANOTIFICA") IsNot DBNull.Value Then
                            CellNotifiche.Text = DateTime.Parse(RigheDati.Current("DATAORANOTIFICA")).ToString("HH:mm:ss")
                        Else
                            CellNotifiche.Text = "&nbsp "
                        End If

                    Case Else
                        ' The other groups mix days, so this 40% cell prints day/month/year
                        ' followed by the time.
                        CellNotifiche.Width = Unit.Percentage(40)
                        If RigheDati.Current("DATAORANOTIFICA") IsNot Nothing AndAlso RigheDati.Current("DATAORANOTIFICA") IsNot DBNull.Value Then
                            CellNotifiche.Text = DateTime.Parse(RigheDati.Current("DATAORANOTIFICA")).ToString("dd/MM/yyyy HH:mm:ss")
                        Else
                            CellNotifiche.Text = "&nbsp "
                        End If

                End Select

                RowNotifiche.Cells.Add(CellNotifiche)

                '------------------------------------------
                'proprieta che mi servono per lanciare le azioni
                '---------------------------------------------------------------------------------------------
                'CascadeMenu
                Call CentroNotifiche_RigheDati_CascadeMenu(RowNotifiche, RigheDati)

                ' By now the CascadeMenu helper has appended the third cell to RowNotifiche, so
                ' the row joins the table complete.
                NotificheTable.Rows.Add(RowNotifiche)


            Loop
            ' The body is assigned once, after every row has been built.
            St.Body = NotificheTable

            ' Attaching the ScrollTable is the last step, so the caller's cell stays empty if the
            ' loop failed.
            CellPrincipale.Controls.Add(St)


        Catch ex As Exception
            ' Logged and swallowed; the caller still adds the cell to its row.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub
#End Region
#Region "modello condiviso per tutti gli items del centronotifiche"
    ''' <summary>
    ''' Creazione delle row col cell di un centronotifiche dinamico 
    ''' </summary>
    ''' <param name="Row"></param>
    ''' <param name="RigheDati"></param>
    ''' <remarks></remarks>
    Private Sub CentroNotifiche_RigheDati_CascadeMenu(ByRef Row As TableRow, ByVal RigheDati As System.Collections.IEnumerator)

        ' Appends to Row a narrow cell with a button that opens a pop-up menu of actions for the
        ' current notification: mark as read, postpone, and open when the row has a LINK.
        ' RigheDati must already be on a row, because every value is read from Current and the
        ' enumerator is not moved here. The menu is added to this control's Controls rather than
        ' to the row, and LinkToControl ties it to the button.
        Try

            ' Button_EditNotifica
            Dim CellTMP As New TableCell
            ' The 2% width completes the 78/20 or 58/40 split made by the caller.
            CellTMP.Width = Unit.Percentage(2)
            'micro cellina dell'immagine modificabile
            CellTMP.VerticalAlign = VerticalAlign.Top
            CellTMP.HorizontalAlign = HorizontalAlign.Right

            Dim CellDisabled As Boolean = False

            '----------------------------------------------
            ' button che può essere rappresentato in due modi
            ' 1) aspetto notifica
            ' 2) icona da download
            Dim Button_EditNotifica As New HtmlInputButton
            ' The button and menu IDs both combine key and source program, so two notifications
            ' with the same key from different programs get distinct controls.
            Button_EditNotifica.ID = "ButtonMenu_" & RigheDati.Current("CHIAVE") & "_" & RigheDati.Current("PROGRAMMAORIGINE")
            Button_EditNotifica.Attributes.Add("class", "ButtonDownload")


            '--------------------------------------------
            ' TITOLO
            '--------------------------------------------
            Dim TitleCascadeMenu As String = ""

            If LanguagePWNET.ContainsKey("azioni") = True Then
                TitleCascadeMenu = LanguagePWNET("azioni")
            Else
                TitleCascadeMenu = "azioni"
            End If

            ' The menu's ID follows the same Menu_ key _ program pattern as the button, and its
            ' title is the translated "azioni" caption.
            Dim CascadeMenu As New CascadeMenu(Login, "Menu_" & RigheDati.Current("CHIAVE") & "_" & RigheDati.Current("PROGRAMMAORIGINE"), Me.ClientID, True, True, TitleCascadeMenu, 0)

            Dim StrTMP As String = ""

            '---------------------------------------------------------------------------------------------
            'APRI  DISATTIVA
            GeneraUrl(StrTMP)

            '---------------------------------------------------------------------------------------------
            '   SEGNA COME LETTO
            '---------------------------------------------------------------------------------------------
            If LanguagePWNET.ContainsKey("segnacomeletto") = True Then
                TitleCascadeMenu = LanguagePWNET("segnacomeletto")
            Else
                TitleCascadeMenu = "segnacomeletto"
            End If

            ' Mark as read posts azione=segnacomeletto with the same combochiaveprog as a row
            ' click. It reloads container1, the region the search button reloads, not the detail
            ' region container2.
            StrTMP = "app=" & HttpUtility.UrlEncode(Request("app"))
            StrTMP &= "&page=" & HttpUtility.UrlEncode(Request("page"))
            StrTMP &= "&azione=segnacomeletto"
            StrTMP &= "&cercanotifica=" & HttpUtility.UrlEncode(Request("cercanotifica"))
            StrTMP &= "&combochiaveprog=" & RigheDati.Current("CHIAVE") & "-" & RigheDati.Current("PROGRAMMAORIGINE")

            GeneraUrl(StrTMP)

            ' Each AddButton takes the click script, a CSS icon class, the caption and the
            ' direction the entry opens in.
            CascadeMenu.AddButton("AjaxExecute('" & StrTMP & "','" & HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');", "ButtonAccept", TitleCascadeMenu, CascadeMenu.Direzione.Destra)

            '---------------------------------------------------------------------------------------------
            '   RIMANDA
            '---------------------------------------------------------------------------------------------
            If LanguagePWNET.ContainsKey("rimanda") = True Then
                TitleCascadeMenu = LanguagePWNET("rimanda")
            Else
                TitleCascadeMenu = "rimanda"
            End If

            ' Postpone requests the same infonotifica view as a row click, but with
            ' provenienza=cascade instead of windowinfo, and loads it into container2.
            StrTMP = "app=" & HttpUtility.UrlEncode(Request("app"))
            StrTMP &= "&page=" & HttpUtility.UrlEncode(Request("page"))
            StrTMP &= "&azione=infonotifica"
            StrTMP &= "&cercanotifica=" & HttpUtility.UrlEncode(Request("cercanotifica"))
            StrTMP &= "&provenienza=cascade"
            StrTMP &= "&combochiaveprog=" & RigheDati.Current("CHIAVE") & "-" & RigheDati.Current("PROGRAMMAORIGINE")

            GeneraUrl(StrTMP)
            ' ButtonClock is the icon class for the postpone entry.
            CascadeMenu.AddButton("AjaxExecute('" & StrTMP & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonClock", TitleCascadeMenu, CascadeMenu.Direzione.Destra)
            '-------------------------------------------------------
            ' Gestione finale
            ' se ci fosse un link lo aggiunge
            '-------------------------------------------------------
            If (RigheDati.Current("LINK") & "").Trim <> "" Then
                '-------------------------------------------------------
                ' Link
                '-------------------------------------------------------
                If LanguagePWNET.ContainsKey("apri") = True Then
                    TitleCascadeMenu = LanguagePWNET("apri")
                Else
                    TitleCascadeMenu = "apri"
                End If
                ' The open entry exists only when LINK is non-blank. StrTMP is reset and passed
                ' through GeneraUrl, and whatever it then holds is appended after default.aspx?
                ' and the trimmed LINK.
                StrTMP = ""
                GeneraUrl(StrTMP)
                ' CreaScriptCambioTab wraps that URL in the script run when the entry is clicked.
                CascadeMenu.AddButton(Utility.CreaScriptCambioTab("default.aspx?" & (RigheDati.Current("LINK") & "").trim & StrTMP, ""), "ButtonNext", TitleCascadeMenu, CascadeMenu.Direzione.Destra)
                '-----------------------------------------------
            End If
            '-----------------------------------------------
            '---------------------------------------------------------------------------------------------
            ' Aggiunge le cascade al form
            '---------------------------------------------------------------------------------------------
            Me.Controls.Add(CascadeMenu)


            '---------------------------------------------------------------------------------------------
            '   COLLEGAMENTO DEL BUTTON CASCADE CON CASCADE
            '---------------------------------------------------------------------------------------------
            CascadeMenu.LinkToControl(Button_EditNotifica, CascadeMenu.MouseButtons.LeftButton, CascadeMenu.Direzione.Destra)
            ' The menu is registered and linked before the button joins the cell, and the cell is
            ' then appended as the row's third cell.
            CellTMP.Controls.Add(Button_EditNotifica)

            Row.Cells.Add(CellTMP)

        Catch ex As Exception
            ' Logged and swallowed; without this cell the row has only two cells.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#End Region




End Class
