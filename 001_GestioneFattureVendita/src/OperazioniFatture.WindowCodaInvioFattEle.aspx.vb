' Builds the server-side controls for the electronic invoice send-queue window, plus a routine
' that fills a table cell with buttons for an invoice file and its HTML renderings.
' GeneraWindowCodaInvioFattEle creates the window and adds it to the page. It then calls the table
' builder, which opens one ODBC connection and adds a toolbar, a heading and a scroll table whose
' header and body come from two functions. The header and body must keep the same seven columns in
' the same order and widths. In the browser, toolbar and row buttons post AJAX requests that carry
' azione values and queue keys read from the row checkboxes. Every method catches its own
' exceptions and logs them with Login.Utente instead of passing them to the caller.
#Region " Import "

Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports ControlliGrafici
Imports PopUpRicerca
Imports SelezionaData
Imports WebWindow
Imports FileUpload
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports System.Data
Imports UIRenderer
Imports System.Math
Imports System.Linq
Imports System.Xml
Imports Siberix
Imports Siberix.ReportWriter

#End Region

''' <summary>
''' Gestione Fatture Vendita
''' </summary>
''' <remarks></remarks>
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region " Dichiarazioni "

#End Region

#Region "Gestione Fatture Elettroniche"

#Region "Dettagli Fattura Elettronica Out"

#Region "Gestione Tabella"

    ''' <summary>
    ''' Genera la Cella del documento
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Row"></param>
    ''' <param name="ObjStato"></param>
    ''' <param name="ObjInstestatario"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowDettagliFattEle_Tabella_CellaDoc(ByRef DBData As OdbcConnection, ByRef Row As TableRow, ByVal ObjStato As FunzioniFattureVendita.StatoFattElettronica, ByVal ObjInstestatario As FunzioniElementi.AnagraficaElementi)

        ' Builds the document cell: a button for the original file, plus buttons for the HTML
        ' renderings that exist on disk. A failed transform is logged and the cell is still added;
        ' any other failure is logged and the cell is not added.
        Try

            Dim Cell As TableCell = New TableCell
            Dim LocalControl As HtmlControls.HtmlInputButton = Nothing

            Dim PathFile As String = ""
            Dim MimeTypeFile As String = ""

            ' Keeps only the text before the first dot of the stored file name, so
            ' "fattura.xml.p7m" gives "fattura". This base name is used to name the generated HTML
            ' files.
            Dim NomeDocumento As String = Utility.ValidateString(ObjStato.NomeDocumento.Trim.Split("."c).First, TelnoVan.TelnoVan.MatchType.ANonNullo)

            ' MapPath resolves the stylesheets inside the application folder, so these strings are
            ' never empty. Only the File.Exists checks further down decide whether a transform
            ' runs.
            Dim FileXSLTAsso As String = Server.MapPath("FogliDiStile\AssoSoftware.xsl")

            Dim FileXSLTOrdinarioPA As String = Server.MapPath("FogliDiStile\Ordinaria_PA.xsl")
            Dim FileXSLTOrdinario As String = Server.MapPath("FogliDiStile\Ordinaria.xsl")

            ' All three output files go into the same generic directory and differ only by suffix.
            ' For "fattura" they are "fattura_AssoSW.html", "fattura_Ordinario_PA.html" and
            ' "fattura_Ordinario.html". Because the names depend only on the document name, a
            ' later call for the same document overwrites them.
            Dim PathFileAssoSW As String = String.Concat(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectoryPWGenerico, "GENERIC", "", "", 0, ""), "\", NomeDocumento, "_AssoSW.html")
            Dim PathFileOrd_PA As String = String.Concat(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectoryPWGenerico, "GENERIC", "", "", 0, ""), "\", NomeDocumento, "_Ordinario_PA.html")
            Dim PathFileOrd As String = String.Concat(Utility.CreatePath(TelnoVan.TelnoVan.TypePath.DirectoryPWGenerico, "GENERIC", "", "", 0, ""), "\", NomeDocumento, "_Ordinario.html")

            Dim DatiFattura As PWKernel.FunzioniDocumentale.DocumentProperty

            ' A positive KDoc means the file is in the document archive. Otherwise the only source
            ' is UrlDocumento, and PathFile stays empty if that path is blank or missing on disk.
            If ObjStato.KDoc > 0 Then

                DatiFattura = FunzioniDocumentale.PrelevaDocumentoDaCodice(DBData, ObjStato.KDoc)

                ' A missing archive record or an empty path throws into the outer Catch. That logs
                ' the error, and the cell is never added to Row.
                If DatiFattura.Codice <= 0 Then
                    Throw New Exception("er_PrelevaDocumentoDaCodice_" & ObjStato.KDoc)
                End If

                Dim Anno As String = ""
                PathFile = FunzioniDocumentale.RecuperaFileFromPWArchivio(DBData, DatiFattura.Codice)
                If If(PathFile, "").Trim = "" Then
                    Throw New Exception("er_RecuperaFileFromPWArchivio_" & DatiFattura.Codice)
                End If
                MimeTypeFile = DatiFattura.Mime

                ' When the archived path is not on disk, UrlDocumento is tried instead. If it is
                ' also missing, PathFile keeps the archived path. Either way the mime value falls
                ' back to the last extension of the name, so "fattura.xml.p7m" gives "p7m".
                If IO.File.Exists(PathFile) = False Then
                    If If(ObjStato.UrlDocumento, "").Trim <> "" AndAlso IO.File.Exists(If(ObjStato.UrlDocumento, "").Trim) Then
                        PathFile = If(ObjStato.UrlDocumento, "").Trim
                    End If

                    MimeTypeFile = ObjStato.NomeDocumento.Trim.Split("."c).Last.ToLower
                End If

            Else
                If If(ObjStato.UrlDocumento, "").Trim <> "" AndAlso IO.File.Exists(If(ObjStato.UrlDocumento, "").Trim) Then
                    PathFile = If(ObjStato.UrlDocumento, "").Trim
                End If

                MimeTypeFile = ObjStato.NomeDocumento.Trim.Split("."c).Last.ToLower
            End If

            ' The original-file button is added whenever a path is known, without checking that
            ' the file exists. The path and mime value are passed to fileviewer.aspx in the query
            ' string.
            If If(PathFile, "").Trim <> "" Then

                LocalControl = New HtmlControls.HtmlInputButton
                LocalControl.Attributes.Add("class", "ButtonFileXml")
                LocalControl.Attributes.Add("onclick", "window.open('fileviewer.aspx?file=" & Utility.CryptData(PathFile) & "&mime=" & MimeTypeFile & "');")
                Cell.Controls.Add(LocalControl)

            End If

            ' The transforms have their own Try so that a failure, including an empty PathFile, is
            ' only logged. Buttons are still built afterwards for any HTML files that exist on
            ' disk, even ones written by an earlier call.
            Try
            Dim xslt As New System.Xml.Xsl.XslCompiledTransform

            If If(FileXSLTAsso, "").Trim <> "" AndAlso IO.File.Exists(FileXSLTAsso) = True Then
                xslt.Load(FileXSLTAsso)

                ' Transform reads the invoice XML from PathFile and writes HTML to the output
                ' path. It replaces any file already there.
                xslt.Transform(PathFile, PathFileAssoSW)
            End If

            xslt = Nothing

            ' Recipients marked as public administration get the PA stylesheet, and all others get
            ' the ordinary one. Only one of the two ordinary renderings is produced per call.
            If ObjInstestatario.AttributiFinanziari.PaPr = FunzioniElementi.PaPr.Pubblica Then

                Dim xsltOrd_PA As New System.Xml.Xsl.XslCompiledTransform

                If If(FileXSLTOrdinarioPA, "").Trim <> "" AndAlso IO.File.Exists(FileXSLTOrdinarioPA) = True Then
                    xsltOrd_PA.Load(FileXSLTOrdinarioPA)

                    xsltOrd_PA.Transform(PathFile, PathFileOrd_PA)
                End If

                xsltOrd_PA = Nothing

            Else

                Dim xsltOrd As New System.Xml.Xsl.XslCompiledTransform

                If If(FileXSLTOrdinario, "").Trim <> "" AndAlso IO.File.Exists(FileXSLTOrdinario) = True Then
                    xsltOrd.Load(FileXSLTOrdinario)

                    xsltOrd.Transform(PathFile, PathFileOrd)
                End If

                xsltOrd = Nothing

            End If
            Catch exXslt As Exception
                Utility.LogRecord(exXslt, Login.Utente)
            End Try

            ' Each rendering gets a button only if its file is actually on disk. The two ordinary
            ' files are checked no matter which recipient type was just processed.
            If If(PathFileAssoSW, "").Trim <> "" AndAlso IO.File.Exists(If(PathFileAssoSW, "").Trim) Then

                LocalControl = New HtmlControls.HtmlInputButton
                LocalControl.Attributes.Add("class", "ButtonFilePdf")
                LocalControl.Attributes.Add("onclick", "window.open('fileviewer.aspx?file=" & Utility.CryptData(PathFileAssoSW) & "&mime=html&contenttype=text');")
                Dim ToolTip As String = ""
                ' Tooltips use the translated text when the key is present, and otherwise the key
                ' itself.
                If Language.ContainsKey("fileassosw") = True Then
                    ToolTip = Language.Item("fileassosw")
                Else
                    ToolTip = "fileassosw"
                End If
                LocalControl.Attributes.Add("title", ToolTip)
                Cell.Controls.Add(LocalControl)

            End If

            If If(PathFileOrd_PA, "").Trim <> "" AndAlso IO.File.Exists(If(PathFileOrd_PA, "").Trim) Then

                LocalControl = New HtmlControls.HtmlInputButton
                LocalControl.Attributes.Add("class", "ButtonFileTxt")
                LocalControl.Attributes.Add("onclick", "window.open('fileviewer.aspx?file=" & Utility.CryptData(PathFileOrd_PA) & "&mime=html&contenttype=text');")
                Dim ToolTip As String = ""
                If Language.ContainsKey("fileordinario") = True Then
                    ToolTip = Language.Item("fileordinario")
                Else
                    ToolTip = "fileordinario"
                End If
                LocalControl.Attributes.Add("title", ToolTip)
                Cell.Controls.Add(LocalControl)

            End If

            If If(PathFileOrd, "").Trim <> "" AndAlso IO.File.Exists(If(PathFileOrd, "").Trim) Then

                LocalControl = New HtmlControls.HtmlInputButton
                LocalControl.Attributes.Add("class", "ButtonFileTxt")
                LocalControl.Attributes.Add("onclick", "window.open('fileviewer.aspx?file=" & Utility.CryptData(PathFileOrd) & "&mime=html&contenttype=text');")
                Dim ToolTip As String = ""
                If Language.ContainsKey("fileordinario") = True Then
                    ToolTip = Language.Item("fileordinario")
                Else
                    ToolTip = "fileordinario"
                End If
                LocalControl.Attributes.Add("title", ToolTip)
                Cell.Controls.Add(LocalControl)

            End If

            ' An empty cell is still added to the row, so a call that reaches this point always
            ' adds one cell.
            If Not Cell.Controls.Count > 0 Then
                Cell.Text = ""
            End If

            ' Row is changed in place. The caller owns the row and must add it to a table itself.
            Row.Cells.Add(Cell)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Genera Windows della Gestione Fatture Elettroniche Out
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowDettagliFattEle_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        ' Builds the heading block of the invoice details window: an icon cell 60 pixels wide and
        ' a translated description. It adds this to Window directly.
        Try

            'TABELLA INTESTAZIONE 
            Dim TableHead As Table = New Table
            TableHead.CssClass = "WhiteTable"
            TableHead.Width = Unit.Percentage(100)
            TableHead.CellPadding = 3
            TableHead.CellSpacing = 3

            Dim RowHead As TableRow = New TableRow

            Dim Cell As TableCell

            'ICONA
            Cell = New TableCell
            Cell.Width = Unit.Pixel(60)
            Dim LocalControl As HtmlGenericControl = New HtmlGenericControl("DIV")
            LocalControl.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell.Controls.Add(LocalControl)
            RowHead.Cells.Add(Cell)

            'DESCRIZIONE ICONA
            Cell = New TableCell
            If Language.ContainsKey("dettaglifatturaelettronica") = True Then
                Cell.Text = Language.Item("dettaglifatturaelettronica")
            Else
                Cell.Text = "dettaglifatturaelettronica"
            End If
            RowHead.Cells.Add(Cell)

            'Aggiunge la riga alla tabella
            TableHead.Rows.Add(RowHead)
            'Aggiunge la tabella alla window
            Window.Controls.Add(TableHead)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region

#End Region

#Region "Gestione Coda Invio Out"

    ''' <summary>
    ''' Genera Windows della Gestione Fatture Elettroniche Out
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowCodaInvioFattEle()

        ' Creates the queue window, registers it in the page and fills it. The window and keyboard
        ' list IDs used here must match the IDs in the OnClose script and in the row buttons'
        ' scripts.
        Try

            'DICHIARAZIONI
            Dim Window As WebWindow.WebWindow = New WebWindow.WebWindow(Login, "windowcodainviofattele", True, Request("container2"))

            'GESTIONE WINDOWS (PER LA RICERCA)
            If Language.ContainsKey("codainviofattele") = True Then
                Window.Title = Language.Item("codainviofattele")
            Else
                Window.Title = "codainviofattele"
            End If
            Window.Width = 900
            Window.Height = 670

            'Gestione OnClose
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=5"
            Url &= "&azione=" & "showtable"
            GeneraUrl(Url, False, False, False)

            ' On close, the window turns off both keyboard lists registered below. It then posts
            ' page 5 with azione showtable to the container named in the container1 request value.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowcodainviofattele');DeActivateFunctionKeyList('toolwindowcodainviofattele');" &
                                   "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

            'GENERA STRUTTURE DI LAVORO DELLA WINDOW
            Me.Controls.Add(Window)
            'Genera Tabella Gestione Fatture Elettroniche Out
            GeneraWindowCodaInvioFattEle_Tabella(Window)

            'GENERA STRUTTURE DI LAVORO AGGIUNTIVE
            Dim KeyboardList1 As KeyboardManager = New KeyboardManager(Login, CType(Nothing, KeyboardManager.KeyboardButtonsListAction), "windowcodainviofattele")
            Me.Controls.Add(KeyboardList1)
            Dim KeyboardList2 As KeyboardManager = New KeyboardManager(Login, CType(Nothing, KeyboardManager.KeyboardButtonsListFunction), "toolwindowcodainviofattele")
            Me.Controls.Add(KeyboardList2)

            ' Two empty DIVs with fixed IDs are added after the window.
            Dim Container As HtmlGenericControl = New HtmlGenericControl("DIV")
            Container.ID = "Container4"
            Me.Controls.Add(Container)

            Container = New HtmlGenericControl("DIV")
            Container.ID = "Container5"
            Me.Controls.Add(Container)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#Region "Gestione Intestazione"

    ''' <summary>
    ''' Genera l'intestazione della coda di invio Fatture Elettroniche Out
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowCodaInvioFattEle_Intestazione(ByRef Window As WebWindow.WebWindow)

        ' Adds a heading row to Window with the queue icon and the translated
        ' "spiegazionecodainvio" text. On failure the row is only logged and the window is left
        ' without a heading.
        Try

            'TABELLA INTESTAZIONE 
            Dim TableHead As Table = New Table
            TableHead.CssClass = "WhiteTable"
            TableHead.Width = Unit.Percentage(100)
            TableHead.CellPadding = 3
            TableHead.CellSpacing = 3

            Dim RowHead As TableRow = New TableRow

            Dim Cell As TableCell

            'ICONA
            Cell = New TableCell
            Cell.Width = Unit.Pixel(60)
            Dim LocalControl As HtmlGenericControl = New HtmlGenericControl("DIV")
            LocalControl.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell.Controls.Add(LocalControl)
            RowHead.Cells.Add(Cell)

            'DESCRIZIONE ICONA
            Cell = New TableCell
            If Language.ContainsKey("spiegazionecodainvio") = True Then
                Cell.Text = Language.Item("spiegazionecodainvio")
            Else
                Cell.Text = "spiegazionecodainvio"
            End If
            RowHead.Cells.Add(Cell)

            'Aggiunge la riga alla tabella
            TableHead.Rows.Add(RowHead)
            'Aggiunge la tabella alla window
            Window.Controls.Add(TableHead)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region

#Region "Gestione Tabella"

    ''' <summary>
    ''' Genera la tabella della coda di invio Fatture Elettroniche Out
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowCodaInvioFattEle_Tabella(ByRef Window As WebWindow.WebWindow)

        ' One connection is opened here and shared with the body builder. The Finally block closes
        ' it even when building fails partway through.
        Dim DBData As OdbcConnection = New OdbcConnection

        Try

            'APERTURA DATABASE
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'GENERA LA TOOLBAR DELLA WINDOW
            GeneraWindowCodaInvioFattEle_ToolBar(Window)

            'GENERA STRUTTURE DI LAVORO INIZIALI DELLA WINDOW
            GeneraWindowCodaInvioFattEle_Intestazione(Window)

            'GENERA STRUTTURE DI LAVORO FINALI DELLA WINDOW
            Dim Scroll As ScrollTable = New ScrollTable(Login, Me.ClientID, "TabellaCodaInvio", 513, True, Window.Width, True, True)
            Window.Controls.Add(Scroll)
            ' If either builder fails it returns Nothing, and the scroll table gets no header or
            ' body for that part.
            Scroll.Header = GeneraWindowCodaInvioFattEle_Tabella_Header()
            Scroll.Body = GeneraWindowCodaInvioFattEle_Tabella_Dati(DBData)

            'CHIUSURA DATABASE
            DBData.Close()

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        Finally
            'CHIUSURA SICURA DEL DATABASE
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Genera Toolbar della Poup
    ''' </summary>
    ''' <param name="Window"></param>
    ''' <remarks></remarks>
    Private Sub GeneraWindowCodaInvioFattEle_ToolBar(ByRef Window As WebWindow.WebWindow)

        Try

            ' Builds three buttons: select all, deselect all, and refresh the selected queue
            ' entries. Titles fall back to the translation key when no text is found.
            Dim ToolBar As ToolBar = New ToolBar(Login, "toolricercacodafatture", False, ControlliGrafici.ToolBar.AttivaStutturaTastiFunzione.NonAttivare)
            Dim Titolo As String = ""
            Dim Url As String = ""

            'SELEZIONA TUTTO
            If Language.ContainsKey("selezionatutto") = True Then
                Titolo = Language.Item("selezionatutto")
            Else
                Titolo = "selezionatutto"
            End If
            ' CheckboxSelection is called with true or false on the queue table's client ID.
            ToolBar.AddButton("CheckboxSelection(true,'" & Me.ClientID & "_TabellaCodaInvio');", "ButtonCheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            'DESELEZIONA TUTTO
            If Language.ContainsKey("deselezionatutto") = True Then
                Titolo = Language.Item("deselezionatutto")
            Else
                Titolo = "deselezionatutto"
            End If
            ToolBar.AddButton("CheckboxSelection(false,'" & Me.ClientID & "_TabellaCodaInvio');", "ButtonUncheck", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            'AGGIORNA
            Url = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & "aggiornaincoda"
            GeneraUrl(Url, True, True, False)

            ' The fragment closes the JavaScript string, calls CheckedDataToString and reopens it.
            ' The onclick therefore reads AjaxExecute('...&chiavecoda=' +
            ' CheckedDataToString('ID_TabellaCodaInvio','chiavecoda') + '', ...). The keys are
            ' gathered at click time from the chiavecoda attribute that the body builder sets on
            ' each row checkbox.
            Url &= "&chiavecoda='+ CheckedDataToString('" & Me.ClientID & "_TabellaCodaInvio','chiavecoda') + '"
            If Language.ContainsKey("aggiornaselezionati") = True Then
                Titolo = Language.Item("aggiornaselezionati")
            Else
                Titolo = "aggiornaselezionati"
            End If
            ' The request goes to the container named in the container2 request value, with the
            ' window ID as the last argument, like the per-row buttons.
            ToolBar.AddButton("AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST', 'windowcodainviofattele');", "ButtonRefresh", Titolo, ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.None, Nothing)

            Window.Controls.Add(ToolBar)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    ''' <summary>
    ''' Genera Contenuto della pop
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GeneraWindowCodaInvioFattEle_Tabella_Header() As Table

        ' Builds the header table. The column widths add up to 100 percent (10+10+20+7+15+31+7).
        ' Each column must match the width and position of the cell the body builder adds for it.
        Try

            'TABELLA INTESTAZIONE 
            Dim TableHead As Table = New Table
            TableHead.CssClass = "HeaderTable"
            TableHead.Width = Unit.Percentage(100)
            TableHead.CellPadding = 0
            TableHead.CellSpacing = 0

            Dim RowHead As TableRow = New TableRow
            RowHead.CssClass = "HeaderRow"

            Dim CellHead As TableHeaderCell

            'NUMERO
            CellHead = New TableHeaderCell
            CellHead.HorizontalAlign = HorizontalAlign.Center
            CellHead.Width = Unit.Percentage(10)
            If Language.ContainsKey("num") = True Then
                CellHead.Text = Language.Item("num")
            Else
                CellHead.Text = "num"
            End If
            RowHead.Cells.Add(CellHead)

            'DATA
            CellHead = New TableHeaderCell
            CellHead.HorizontalAlign = HorizontalAlign.Center
            CellHead.Width = Unit.Percentage(10)
            If Language.ContainsKey("data") = True Then
                CellHead.Text = Language.Item("data")
            Else
                CellHead.Text = "data"
            End If
            RowHead.Cells.Add(CellHead)

            'INTESTATARIO
            CellHead = New TableHeaderCell
            CellHead.HorizontalAlign = HorizontalAlign.Center
            CellHead.Width = Unit.Percentage(20)
            If Language.ContainsKey("intestatario") = True Then
                CellHead.Text = Language.Item("intestatario")
            Else
                CellHead.Text = "intestatario"
            End If
            RowHead.Cells.Add(CellHead)

            'INVIATO
            CellHead = New TableHeaderCell
            CellHead.HorizontalAlign = HorizontalAlign.Center
            CellHead.Width = Unit.Percentage(7)
            If Language.ContainsKey("inviato") = True Then
                CellHead.Text = Language.Item("inviato")
            Else
                CellHead.Text = "inviato"
            End If
            RowHead.Cells.Add(CellHead)

            'DATA IN CODA
            CellHead = New TableHeaderCell
            CellHead.HorizontalAlign = HorizontalAlign.Center
            CellHead.Width = Unit.Percentage(15)
            If Language.ContainsKey("dataincoda") = True Then
                CellHead.Text = Language.Item("dataincoda")
            Else
                CellHead.Text = "dataincoda"
            End If
            RowHead.Cells.Add(CellHead)

            'ERRORI IN INVIO
            CellHead = New TableHeaderCell
            CellHead.HorizontalAlign = HorizontalAlign.Center
            CellHead.Width = Unit.Percentage(31)
            If Language.ContainsKey("errinvio") = True Then
                CellHead.Text = Language.Item("errinvio")
            Else
                CellHead.Text = "errinvio"
            End If
            RowHead.Cells.Add(CellHead)

            'Aggiunge la riga alla tabella
            TableHead.Rows.Add(RowHead)

            'COLONNA VUOTA
            CellHead = New TableHeaderCell
            CellHead.HorizontalAlign = HorizontalAlign.Center
            CellHead.Width = Unit.Percentage(7)
            CellHead.Text = "&nbsp;"
            RowHead.Cells.Add(CellHead)

            'Aggiunge la riga alla tabella
            TableHead.Rows.Add(RowHead)

            Return TableHead

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing leaves the scroll table without a header. The caller does not
            ' check for it.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Genera Contenuto della pop
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GeneraWindowCodaInvioFattEle_Tabella_Dati(ByRef DBData As OdbcConnection) As Table

        ' Builds one row per queued invoice, using the connection the caller opened. Any exception
        ' not handled per row makes the whole body Nothing.
        Try

            'DICHIARAZIONI
            Dim RetTable As Table
            Dim Row As TableRow
            Dim Cell As TableCell
            Dim ToolTip As String = ""

            'TABELLA DATI     
            RetTable = New Table
            RetTable.CssClass = "CoolGridSmall"
            RetTable.Width = Unit.Percentage(100)
            RetTable.CellPadding = 1
            RetTable.CellSpacing = 0

            ' A missing or empty queue returns a table with no rows, not Nothing.
            Dim ListaFatture As ArrayList = FunzioniFattureVendita.RecuperaCodaInvioFattEle(DBData)
            If Not ListaFatture Is Nothing AndAlso ListaFatture.Count > 0 Then

                Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = Nothing

                For Each TmpFattura As FunzioniFattureVendita.FattElettronicaInCoda In ListaFatture

                    'PRELEVA LA FATTURA
                    TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, TmpFattura.ChiaveFatt)

                    ' A queued entry whose invoice header or recipient cannot be loaded is logged
                    ' and skipped, and the other entries are still shown.
                    If TestataFattura.Chiave <= 0 Then
                        Utility.LogRecord(New Exception("er_RecuperaTestataFatturaVendita_" & TmpFattura.ChiaveFatt), Login.Utente)
                        Continue For
                    End If

                    'PRELEVA L'INTESTATARIO
                    Dim ObjInvio As FunzioniElementi.AnagraficaElementi = New FunzioniElementi.AnagraficaElementi
                    ' The recipient is loaded by the original holder code of the invoice header.
                    ' An empty Codice is treated as not found.
                    ObjInvio = FunzioniElementi.PrelevaAnagraficaElementi(DBData, TestataFattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.PRN, False, False, False, False, False)

                    If ObjInvio.Codice = "" Then
                        Utility.LogRecord(New Exception("er_PrelevaAnagraficaElementi_" & TestataFattura.IntestatarioOriginale), Login.Utente)
                        Continue For
                    End If

                    'CREA LA RIGA
                    Row = New TableRow

                    'NUMERO FATTURA
                    Cell = New TableCell
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Cell.CssClass = "LinkCell"
                    Cell.Width = Unit.Percentage(10)
                    ' Double-clicking opens the invoice in view mode in a new tab. The key is
                    ' placed inside encodeURIComponent, which runs in the browser when the script
                    ' executes.
                    Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneFattureVendita&page=6&chiavefattura='+ encodeURIComponent('" & Utility.ValidateString(TestataFattura.Chiave, TelnoVan.TelnoVan.MatchType.ANonNullo) & "') + '&modalitascheda=visualizza", ""))
                    Cell.Text = TestataFattura.NumeroFattura
                    Row.Cells.Add(Cell)

                    'DATA FATTURA
                    Cell = New TableCell
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Cell.Width = Unit.Percentage(10)
                    ' DataFattura must be an eight-digit year-month-day string, and it is shown as
                    ' day/month/year. A value in any other format throws, and the outer Catch then
                    ' drops the whole body, not just this row.
                    Cell.Text = Date.ParseExact(TestataFattura.DataFattura, "yyyyMMdd", New DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    Row.Cells.Add(Cell)

                    'INTESTATARIO
                    Cell = New TableCell
                    Cell.CssClass = "textTruncate LinkCell"
                    Cell.HorizontalAlign = HorizontalAlign.Left
                    Cell.Width = Unit.Percentage(20)
                    ' Double-clicking opens the recipient record, passing its code and Tipo.
                    Cell.Attributes.Add("ondblclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneElementi&page=18&codice='+ encodeURIComponent('" & Utility.ValidateString(ObjInvio.Codice, TelnoVan.TelnoVan.MatchType.ANonNullo) & "') + '&tipo=" & ObjInvio.Tipo & "&modalitascheda=visualizza", ""))
                    ' The shown text is the recipient code followed by the RAGIONE value looked up
                    ' in an_enti by CODICE. The same text is used as the tooltip because the cell
                    ' truncates long values.
                    Dim Intestatario As String = ObjInvio.Codice & " - " & Utility.GetCodeValue(DBData, "an_enti", ObjInvio.Codice, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                    Cell.Text = Intestatario
                    Cell.ToolTip = Intestatario
                    Row.Cells.Add(Cell)

                    'INVIATO
                    Cell = New TableCell
                    Cell.CssClass = "textTruncate"
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Cell.Width = Unit.Percentage(7)
                    Dim InputButton As HtmlInputButton = New HtmlInputButton
                    ' Sent entries show a tick button and unsent ones a close button. The button
                    ' is only an indicator and has no click handler.
                    If TmpFattura.Sent Then
                        InputButton.Attributes.Add("class", "ButtonTick")
                    Else
                        InputButton.Attributes.Add("class", "ButtonClose")
                    End If
                    Cell.Controls.Add(InputButton)
                    Row.Cells.Add(Cell)

                    'DATA PW
                    Cell = New TableCell
                    Cell.CssClass = "textTruncate"
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Cell.Width = Unit.Percentage(15)
                    ' PWData is shown with seconds, so entries queued in the same minute can still
                    ' be told apart.
                    Cell.Text = TmpFattura.PWData.ToString("dd/MM/yyyy HH:mm:ss")
                    Cell.ToolTip = TmpFattura.PWData.ToString("dd/MM/yyyy HH:mm:ss")
                    Row.Cells.Add(Cell)

                    'ERRORE
                    Cell = New TableCell
                    Cell.CssClass = "textTruncate"
                    Cell.HorizontalAlign = HorizontalAlign.Left
                    Cell.Width = Unit.Percentage(31)
                    ' The stored error key is translated, and %PARAMETRO% is replaced with the
                    ' entry's parameter. A translation "Campo %PARAMETRO% mancante" with parameter
                    ' "CAP" becomes "Campo CAP mancante".
                    Cell.Text = Language.Translate(TmpFattura.Errore, "").Replace("%PARAMETRO%", TmpFattura.ParametroErrore)
                    Cell.ToolTip = Cell.Text
                    Row.Cells.Add(Cell)

                    'AZIONI
                    Cell = New TableCell
                    Cell.HorizontalAlign = HorizontalAlign.Center
                    Cell.Width = Unit.Percentage(7)
                    ' Actions appear only for entries that are not yet sent and whose invoice is
                    ' still in the DaFatturaInt state. Other rows get an empty action cell, so
                    ' every row keeps seven cells to match the header.
                    If TmpFattura.Sent = False AndAlso TestataFattura.StatoFattElettronica = FunzioniFattureVendita.StatoFatturazioneElettronica.DaFatturaInt Then

                        Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
                        Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
                        ' The invoice key goes into chiavecoda as it is, and Url then passes
                        ' through GeneraUrl. The azione value is appended later, separately for
                        ' each button.
                        Url &= "&chiavecoda=" & TmpFattura.ChiaveFatt
                        GeneraUrl(Url, False, False, True)

                        Dim Checkbox As HtmlInputCheckBox = New HtmlInputCheckBox
                        ' The checkbox carries the key in its chiavecoda attribute. The toolbar's
                        ' CheckedDataToString call reads this attribute to build the refresh
                        ' request for the selected rows.
                        Checkbox.ID = TmpFattura.ChiaveFatt
                        Checkbox.Attributes.Add("chiavecoda", TmpFattura.ChiaveFatt)
                        Cell.Controls.Add(Checkbox)

                        Dim LocalControl As HtmlInputButton

                        LocalControl = New HtmlInputButton
                        LocalControl.Attributes.Add("class", "ButtonRefresh")
                        ' Both row buttons first turn off the window's keyboard lists and then
                        ' post to the container2 target. They differ only in azione:
                        ' aggiornaincoda refreshes the entry, and eliminaincoda removes it.
                        LocalControl.Attributes.Add("onclick", "DeActivateActionKeyList('windowcodainviofattele');DeActivateFunctionKeyList('toolwindowcodainviofattele');AjaxExecute('" & Url & "&azione=aggiornaincoda','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST', 'windowcodainviofattele')")
                        Cell.Controls.Add(LocalControl)

                        LocalControl = New HtmlInputButton
                        LocalControl.Attributes.Add("class", "ButtonDelete")
                        LocalControl.Attributes.Add("onclick", "DeActivateActionKeyList('windowcodainviofattele');DeActivateFunctionKeyList('toolwindowcodainviofattele');AjaxExecute('" & Url & "&azione=eliminaincoda','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "', 'POST', 'windowcodainviofattele')")
                        Cell.Controls.Add(LocalControl)

                    End If
                    Row.Cells.Add(Cell)

                    'Aggiunge la riga alla tabella
                    RetTable.Rows.Add(Row)

                Next

            End If

            ' The table is returned even when every entry was skipped.
            Return RetTable

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing leaves the scroll table with no body, and the error is only
            ' logged.
            Return Nothing

        End Try

    End Function

#End Region

#End Region

#End Region

End Class
