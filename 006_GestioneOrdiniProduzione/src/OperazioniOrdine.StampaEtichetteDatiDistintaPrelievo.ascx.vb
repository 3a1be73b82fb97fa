' Builds three things for production orders: a list of orders or deposits awaiting label printing,
' a picking-list PDF opened in a new browser window, and a window of suspended deposits. The list
' is driven by request parameters, which become a query on vl_ordprz_vers. Each resulting row gets
' a print button whose AJAX URL carries the same filters back. Both PDF functions load the report
' dictionary into the shared Language field before rendering, so later label lookups in the same
' request read from that dictionary. The suspended-deposits window opens its own connection, adds
' a heading table and a scroll table to the control, and only then adds the window itself.
Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    Private MOSTRA_COMMESSA As Boolean = False

#Region "Genera window stampa etichette"

    ''' <summary>
    ''' Genera Window stampa etichette : Dati
    ''' se modalita "ordini": elenco ordini da stampare
    ''' se modalita "versamenti": elenco pallet/versamenti da stampare
    ''' Parametri URL:
    '''     cercalineaprod: codice linea produzione
    '''     cercasettimana: cerca ordini/versamenti con settimana minore o uguale a
    '''     cercagiorno: cerca ordini/versamenti in data 
    '''     stampatoetich: cerca solo gli ordini/versamenti dove "stampato=stampatoetich" 
    '''     findnumeroordine: cerca ordine per numero
    '''     findprodotto:   cerca ordine per prodotto (codice)
    '''     findlotto:  cerca ordine per lotto/versamento (chiave)
    '''     modalitastampaetich: [ordini | versamenti]
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <returns>Tabella con lista ordini/versamenti da stampare etichette</returns>
    Private Function GeneraWindowStampaEtichette_Dati(ByRef DBdata As Odbc.OdbcConnection) As System.Web.UI.WebControls.Table

        ' Any failure, including a CInt or CLng conversion of a non-numeric filter, is logged and
        ' makes the function return Nothing instead of a table.
        Try
            Dim button As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
            Dim Popup As PopUpRicerca.PopupRicerca = Nothing
            Dim url As String = ""
            Dim ok As Boolean = False
            ' Last CHIAVE emitted in orders mode. Because it starts at 0, a first row whose key is
            ' 0 is also skipped.
            Dim currentkey As Integer = 0

            Dim riga As System.Web.UI.WebControls.TableRow = Nothing
            Dim cella As System.Web.UI.WebControls.TableCell = Nothing
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0

            Dim ExistsFilter As Boolean = False
            Dim LineaProd As String = ""
            Dim KeyAltraDistinta As Integer = 0

            ' cercalineaprod wins over lineadef. A line alone does not set ExistsFilter, so it
            ' never triggers a search by itself.
            If If(Request.Item("cercalineaprod"), "").Trim <> "" Then
                LineaProd = If(Request.Item("cercalineaprod"), "").Trim
            ElseIf If(Request.Item("lineadef"), "").Trim <> "" Then
                LineaProd = If(Request.Item("lineadef"), "").Trim
            End If
            ' Only week, a valid day, order number, product or lot count as a filter.
            ' stampatoetich and the line only narrow a search that one of these has started.
            If (If(Request.Item("cercasettimana"), "").Trim <> "") Then ExistsFilter = True
            ' A cercagiorno that Utility.IsDate rejects neither counts as a filter nor is added to
            ' the query.
            If If(Request.Item("cercagiorno"), "").Trim <> "" AndAlso Utility.IsDate(If(Request.Item("cercagiorno"), "").Trim) Then ExistsFilter = True

            If (If(Request.Item("findnumeroordine"), "").Trim <> "") Then ExistsFilter = True
            If (If(Request.Item("findprodotto"), "").Trim <> "") Then ExistsFilter = True
            If (If(Request.Item("findlotto"), "").Trim <> "") Then ExistsFilter = True

            Dim filtrostampato As PWKernel.FunzioniStampe.RicercaStampato = PWKernel.FunzioniStampe.RicercaStampato.Tutti
            Dim filtrostamp As String = If(Request.Item("stampatoetich"), "").Trim
            Dim filtrostampval As Integer = 0
            ' A non-numeric or missing stampatoetich leaves the Tutti value, so no printed-state
            ' condition is added.
            If Integer.TryParse(filtrostamp, filtrostampval) Then
                filtrostampato = CInt(If(Request.Item("stampatoetich"), "").Trim)
            End If

            If ExistsFilter Then
                ' A lot search matches the lot header's origin reference, not the lot key itself.
                If If(Request.Item("findlotto"), "").Trim <> "" Then
                    ' SE E' STATA EFFETTUATA UNA RICERCA PER LOTTO, RECUPERO LA TESTATA
                    Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = Me.FunzioniControlloQualita.RecuperaTestataLotto(DBdata, CInt(If(Request.Item("findlotto"), "").Trim))
                    ' A lot with no header or no positive origin reference leaves KeyAltraDistinta
                    ' at 0, so the query asks for CHIAVE=0.
                    If (TestataLotto.Chiave > 0) Then
                        If (TestataLotto.ChiaveTestataRiferimentoOrigine > 0) Then
                            KeyAltraDistinta = TestataLotto.ChiaveTestataRiferimentoOrigine
                        End If
                    End If
                End If

                Dim Query As String = "SELECT * FROM  vl_ordprz_vers "
                ' Rows with a null or empty DITTA are listed for every company, and rows with any
                ' non-empty STATO are always excluded.
                Query &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
                ' Deposit mode lists only rows that have a deposit key, and it tests
                ' STAMPATOVERSAMENTO rather than the order's STAMPATO flag.
                If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                    Query &= " AND KVERSAMENTO>0"
                    If filtrostampato <> PWKernel.FunzioniStampe.RicercaStampato.Tutti Then
                        Query &= " AND STAMPATOVERSAMENTO=" & CInt(filtrostampato)
                    End If
                Else
                    If filtrostampato <> PWKernel.FunzioniStampe.RicercaStampato.Tutti Then
                        Query &= " AND STAMPATO=" & CInt(filtrostampato)
                    End If
                End If

                If (LineaProd.ToString.Trim <> "") Then
                    Query &= " AND LINEAPRODUZIONE='" & Utility.ValidateString(LineaProd.ToString.Trim, TelnoVan.TelnoVan.MatchType.EqualString) & "'"
                End If
                If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                    ' The week filter is "up to and including", so earlier weeks still waiting are
                    ' shown too.
                    If If(Request.Item("cercasettimana"), "").Trim <> "" Then Query &= " AND WEEKVERSAMENTO<=" & CLng(If(Request.Item("cercasettimana"), "").Trim)
                    ' In deposit mode the deposit datetime is cut to a date and compared with the
                    ' day converted to a date. In order mode DATAORDINE is compared as the same
                    ' eight-digit year-month-day number that is parsed for display below.
                    If If(Request.Item("cercagiorno"), "").Trim <> "" AndAlso Utility.IsDate(If(Request.Item("cercagiorno"), "").Trim) Then Query &= " AND " & Utility.SQL_DateTimeToDate("DATAVERSAMENTO") & "=" & Utility.SQL_IntToDate(CLng(If(Request.Item("cercagiorno"), "").Trim).ToString())
                Else
                    If If(Request.Item("cercasettimana"), "").Trim <> "" Then Query &= " AND SETTIMANA<=" & CLng(If(Request.Item("cercasettimana"), "").Trim)
                    If If(Request.Item("cercagiorno"), "").Trim <> "" AndAlso Utility.IsDate(If(Request.Item("cercagiorno"), "").Trim) Then Query &= " AND DATAORDINE=" & CLng(If(Request.Item("cercagiorno"), "").Trim)
                End If
                If If(Request.Item("findnumeroordine"), "").Trim <> "" Then Query &= " AND NUMEROORDINE ='" & Utility.ValidateString(If(Request.Item("findnumeroordine"), "").Trim, TelnoVan.TelnoVan.MatchType.EqualString) & "'"

                If If(Request.Item("findprodotto"), "").Trim <> "" Then
                    ' The product text matches anywhere in either the code or the description.
                    Query &= " AND (CODICEPRODOTTO LIKE '%" & Utility.ValidateString(If(Request.Item("findprodotto"), "").Trim, TelnoVan.TelnoVan.MatchType.EqualString) & "%' OR "
                    Query &= " DESCPROD LIKE '%" & Utility.ValidateString(If(Request.Item("findprodotto"), "").Trim, TelnoVan.TelnoVan.MatchType.EqualString) & "%')"
                End If
                If If(Request.Item("findlotto"), "").Trim <> "" Then Query &= " AND CHIAVE=" & KeyAltraDistinta

                ' Newest first: deposits by DATAORA, orders by DATAORDINE.
                Query += " ORDER BY "
                If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                    Query += "DATAORA  "
                Else
                    Query += "DATAORDINE  "
                End If
                Query += "DESC"

                Dim Data As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Query, DBdata)
                Dim TemporalTable As DataTable = New DataTable()
                Data.Fill(TemporalTable)

                Dim row As IEnumerator(Of DataRow) = TemporalTable.Rows.GetEnumerator
                ' The order-detail link base is built once outside the loop, and each row appends
                ' only its own key.
                Dim urlnv As String = "app=" & Request.Item("app")
                urlnv &= "&page=6"
                urlnv &= "&tab=dettagli"
                Me.GeneraUrl(urlnv, False, False, False)
                While row.MoveNext
                    ok = True
                    ' In orders mode only the first of consecutive rows sharing a CHIAVE becomes a
                    ' table row. Rows of the same order that are not adjacent in the sorted result
                    ' are not merged.
                    If If(Request.Item("modalitastampaetich"), "").Trim <> "versamenti" Then
                        If currentkey <> row.Current.Item("CHIAVE") Then
                            currentkey = CType(row.Current.Item("CHIAVE"), Integer)
                            ok = True
                        Else
                            ok = False
                        End If
                    End If
                    If ok Then
                        riga = New System.Web.UI.WebControls.TableRow
                        'numero prod
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(15)
                        cella.CssClass = "LinkCell textTruncate"
                        cella.Text = row.Current.Item("NUMEROORDINE")
                        ' Double-clicking the order number opens the order in edit mode on the
                        ' details tab of page 6.
                        cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?" & urlnv & "&chiaveordine=" & row.Current.Item("CHIAVE") & "&modalitascheda=modifica", ""))
                        riga.Cells.Add(cella)
                        'data consegna 
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(20)
                        cella.HorizontalAlign = HorizontalAlign.Center
                        If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                            ' A null deposit date or Date.MinValue leaves the cell empty.
                            If Not row.Current.Item("DATAVERSAMENTO") Is System.DBNull.Value AndAlso row.Current.Item("DATAVERSAMENTO") <> Date.MinValue Then
                                cella.Text = CDate(row.Current.Item("DATAVERSAMENTO")).ToString("dd/MM/yyyy HH:mm:ss")
                            End If
                        Else
                            If (row.Current.Item("DATAORDINE") & "").trim <> "" AndAlso Utility.IsDate(row.Current.Item("DATAORDINE")) Then
                                ' DATAORDINE is read as yyyyMMdd and shown as dd/MM/yyyy.
                                cella.Text = Date.ParseExact(row.Current.Item("DATAORDINE"), "yyyyMMdd", New Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
                            Else
                                cella.Text = ""
                            End If
                        End If
                        riga.Cells.Add(cella)
                        'prodotto
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(46)
                        cella.CssClass = "LinkCell textTruncate"
                        cella.Text = (row.Current.Item("CODICEPRODOTTO") & "").trim & " - " & (row.Current.Item("DESCPROD") & "").trim
                        cella.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneProdotti&page=3&codice=" & row.Current.Item("CODICEPRODOTTO") & "&modalitascheda=visualizza", ""))
                        riga.Cells.Add(cella)
                        'qta
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(15)
                        cella.HorizontalAlign = HorizontalAlign.Right
                        If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                            ' The quantity uses NumeroDecimali decimals. For example, with 2 the
                            ' format is "N2" and 1234.5 shows with group separators and two
                            ' decimals under the current culture.
                            cella.Text = Decimal.Parse(row.Current.Item("QTAVERSATA")).ToString("N" & NumeroDecimali)
                        Else
                            cella.Text = Decimal.Parse(row.Current.Item("QUANTITA")).ToString("N" & NumeroDecimali)
                        End If
                        riga.Cells.Add(cella)
                        'button
                        cella = New System.Web.UI.WebControls.TableCell
                        cella.Width = Unit.Percentage(4)
                        button = New System.Web.UI.HtmlControls.HtmlInputButton
                        button.ID = "ButtonStampEtichOrd_" & row.Current.Item("CHIAVE")
                        button.Attributes.Add("class", "ButtonPrinter")
                        url = "app=" & Request.Item("app")
                        url &= "&page=2"
                        url &= "&azione=stampaetichetta"
                        ' The row key travels as chiaveordine in deposit mode and as keyordini in
                        ' orders mode. kversamento is always sent; in orders mode it comes from
                        ' the first row kept for that order.
                        If If(Request.Item("modalitastampaetich"), "").Trim = "versamenti" Then
                            url &= "&chiaveordine=" & row.Current.Item("CHIAVE")
                        Else
                            url &= "&keyordini=" & row.Current.Item("CHIAVE")
                        End If
                        url &= "&kversamento=" & row.Current.Item("KVERSAMENTO")
                        url &= "&windowprov=stampaetichette" 'impostare parametro così da resettare i filtri stampato e lineaproduzione
                        ' The current filters are echoed so the print action can come back to the
                        ' same list.
                        url &= "&cercalineaprod=" & If(Request.Item("cercalineaprod"), "").Trim
                        url &= "&cercasettimana=" & If(Request.Item("cercasettimana"), "").Trim
                        url &= "&cercagiorno=" & If(Request.Item("cercagiorno"), "").Trim
                        url &= "&stampatoetich=" & If(Request.Item("stampatoetich"), "").Trim
                        ' Only the two free-text filters are JavaScript-encoded, because the URL
                        ' ends up inside a single-quoted literal in the onclick script.
                        url &= "&findnumeroordine=" & HttpUtility.JavaScriptStringEncode(If(Request.Item("findnumeroordine"), "").Trim)
                        url &= "&findprodotto=" & HttpUtility.JavaScriptStringEncode(If(Request.Item("findprodotto"), "").Trim)
                        url &= "&findlotto=" & If(Request.Item("findlotto"), "").Trim
                        Me.GeneraUrl(url, False, False, False)
                        ' Key handling for the list window and its toolbar is disabled before the
                        ' print request is posted into container2.
                        button.Attributes.Add("onclick", "DeActivateActionKeyList('windowlistastamp');DeActivateFunctionKeyList('toolwindowlistastamp');AjaxExecute('" & url & "','" & Request.Item("container2") & "','POST','windowlistastamp');")
                        cella.Controls.Add(button)
                        riga.Cells.Add(cella)

                        Tabella.Rows.Add(riga)
                    End If
                End While
            Else
                ' With no qualifying filter, the table holds one row with the at_inseriscifiltro
                ' prompt, falling back to the key when no translation exists.
                riga = New System.Web.UI.WebControls.TableRow
                cella = New System.Web.UI.WebControls.TableCell
                cella.Width = Unit.Percentage(100)
                If Me.Language.ContainsKey("at_inseriscifiltro") Then
                    cella.Text = Language.Item("at_inseriscifiltro")
                Else
                    cella.Text = "at_inseriscifiltro"
                End If
                riga.Cells.Add(cella)
                Tabella.Rows.Add(riga)
            End If
            Return Tabella
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' Callers receive Nothing rather than an empty table and must handle it.
            Return Nothing
        End Try
    End Function

#End Region

#Region "Genera stampa Pdf distinta di prelievo"
    Private Sub GeneraPDF_DistintaPrelievo()
        Try
            ' chiaveordine is converted implicitly to Integer; a non-numeric value throws and is
            ' only logged.
            Dim PathFileName As String = Me.GeneraPDF_DistintaPrelievo_CreaFile(Request.Item("chiaveordine"))

            ' CreaFile returns an empty string on any failure, so no script is emitted and no
            ' window opens.
            If If(PathFileName, "").Trim <> "" Then
                'Faccio stampare il documento
                Dim ScriptFile As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                ' The returned path goes into the fileviewer query unchanged, and the script runs
                ' in the browser when the control renders.
                ScriptFile.InnerHtml = "window.open('" & "fileviewer.aspx?file=" & PathFileName & "&mime=pdf" & "');"
                Me.Controls.Add(ScriptFile)
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Function GeneraPDF_DistintaPrelievo_CreaFile(ByVal ChiaveOrdine As Integer) As String
        Try
            ' Every "Temp" in the temp path becomes "Applications", so X\Temp gives
            ' X\Applications\GestioneOrdiniProduzione\Dictionary. Assigning Language replaces the
            ' control's dictionary for the rest of the request.
            Dim PathTraduzione = Me.Login.TempPath.Replace("Temp", "Applications") & "\GestioneOrdiniProduzione\Dictionary"
            Language = Utility.GetDictionary(Login.Lingua, PathTraduzione, "report")
            Dim Pdf As New Dordavio_DistintaPrelievo(Login, Language)

            Dim PathFileName = Pdf.GeneraStampa(ChiaveOrdine)

            ' An empty path is turned into an er_GeneraReportPDF_ exception, which the catch below
            ' logs before returning an empty string. A Nothing path fails on Trim and ends the
            ' same way.
            If (PathFileName.Trim = "") Then
                Throw New Exception("er_GeneraReportPDF_" & ChiaveOrdine)
            End If
            Return PathFileName

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same rendering as GeneraPDF_DistintaPrelievo_CreaFile, but the dictionary path comes from
    ''' RootPath instead of TempPath and the language code is lower-cased.
    ''' </summary>
    Function CreaPDF_ArchiaviaDoc(ByVal ChiaveOrdine As Integer) As String
        Try
            Dim PathTraduzione = Me.Login.RootPath & "\PWNET\Applications\GestioneOrdiniProduzione\Dictionary"
            Language = Utility.GetDictionary(Login.Lingua.ToLower, PathTraduzione, "report")
            Dim Pdf As New Dordavio_DistintaPrelievo(Login, Language)

            Dim PathFileName = Pdf.GeneraStampa(ChiaveOrdine)

            If (PathFileName.Trim = "") Then
                Throw New Exception("er_GeneraReportPDF_" & ChiaveOrdine)
            End If
            Return PathFileName

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Used when the control is created by the page framework, where Utility and Login are set up
    ''' elsewhere.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Lets code create the control with Utility, Login, function list and parameters supplied
    ''' directly, which the PDF functions need because they read Login and Utility.
    ''' </summary>
    Public Sub New(ByVal UtilityValue As TelnoVan.TelnoVan, LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ListaFunzioniValue As Dictionary(Of String, String), ListaParametriValue As Dictionary(Of String, String))
        Utility = UtilityValue
        Login = LoginValue
        ListaFunzioni = ListaFunzioniValue
        ListaParametri = ListaParametriValue
    End Sub
#Region "Genera window vers temp"
    ''' <summary>
    ''' Genera window versamenti sospese
    ''' </summary>
    ''' <remarks>Solo buffer dei versamenti che non hanno confermato l'ordine</remarks>
    Private Sub GeneraWindowVersTemp()
        ' One connection is opened here and lent to the table builders, which read through it
        ' before it is closed.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            ' The window id windowverstemp must match the ids given to the keyboard managers
            ' below.
            Dim WebWindow As New WebWindow.WebWindow(Login, "windowverstemp", True, Request.Item("container2"))
            If Me.Language.ContainsKey("verstemp") = True Then
                WebWindow.Title = Language.Item("verstemp")
            Else
                WebWindow.Title = "verstemp"
            End If
            WebWindow.Width = 907
            WebWindow.Height = 460

            ' The table builder adds its heading and scroll table to this control before the
            ' window itself is added.
            GeneraWindowVersTemp_Tabella(DBData, WebWindow)
            Me.Controls.Add(WebWindow)

            ' Gestione tasti
            'F12
            Dim listakeyEnter As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction = Nothing
            ' Enter is bound to the control's ButtonConferma element inside windowverstemp.
            listakeyEnter.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyBoardManager1 As New ControlliGrafici.KeyboardManager(Login, listakeyEnter, "windowverstemp")
            Me.Controls.Add(KeyBoardManager1)
            Dim KeyBoardManager3 As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowverstemp")
            Me.Controls.Add(KeyBoardManager3)

            ' Empty Container4 and Container5 divs are added for later AJAX output, the same ids
            ' the label window uses.
            Dim ContainerDivEti As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerDivEti.ID = "Container4"
            Me.Controls.Add(ContainerDivEti)
            ContainerDivEti = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ContainerDivEti.ID = "Container5"
            Me.Controls.Add(ContainerDivEti)

            DBData.Close()
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection when a failure skipped the Close above.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Genera table scroll versamenti temp
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowVersTemp_Tabella(ByRef DBData As Odbc.OdbcConnection, Window As WebWindow.WebWindow)
        Try
            ' The heading table is added to the control first, so it precedes the scroll table.
            GeneraWindowVersTemp_Intestazione()
            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "ContainerScroolSospese", 340, True, 917, True, True)

            Me.Controls.Add(ScrollTable)

            ' The same empty condition goes to both data and footer, so the totals cover exactly
            ' the listed rows.
            Dim WhereCondition As String = ""

            ' Header, body and footer are assigned after the scroll table is already in the
            ' control collection.
            ScrollTable.Header = GeneraWindowVersTemp_Header()
            ScrollTable.Body = GeneraWindowVersTemp_Dati(DBData, WhereCondition)
            ScrollTable.Footer = GeneraWindowVersTemp_Footer(DBData, WhereCondition)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Genera intestazione del table scroll versamenti temp
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowVersTemp_Intestazione()
        ' The heading is added straight to the control rather than returned. A failure is only
        ' logged, so the rest of the window is still built without it.
        Try

            'Costruisco la tabella di intestazione
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0
            Dim Riga As New System.Web.UI.WebControls.TableRow
            Dim Cella As System.Web.UI.WebControls.TableCell

            'Icona
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.Width = Unit.Pixel(60)
            Dim Div As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ' The icon's CSS class comes from Login.Icona.
            Div.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(Div)
            Riga.Cells.Add(Cella)

            'Descrizione
            Cella = New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "BlueCell"
            If Me.Language.ContainsKey("intestazionerighesospese") Then
                Cella.Text = Language.Item("intestazionerighesospese")
            Else
                Cella.Text = "intestazionerighesospese"
            End If

            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)

            Me.Controls.Add(Tabella)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
