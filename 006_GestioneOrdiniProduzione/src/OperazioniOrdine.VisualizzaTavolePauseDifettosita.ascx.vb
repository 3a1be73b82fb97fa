' Handles detail rows of the production-line report, opens a product's drawing document in a new
' browser window, and builds popup windows that list the pauses of a time recording and the
' defects of a production order. The methods take their inputs from Request fields and share Login
' for the connection string and user, Language for captions, and ListaParametri for configuration.
' Each window method fills its WebWindow with a header table and a data table, then adds the
' window to the control. Keyboard managers and container divs are added after the window. Every
' method catches its own exceptions and logs them through Utility.LogRecord instead of rethrowing,
' and the functions then return Nothing.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Report Linee di Produzione"
    ''' <summary>
    ''' Adds a detail row to dt_ordprz_detreport inside one transaction. The new key is read as
    ''' MAX(CHIAVE)+1 in that same transaction, so a highest key of 41 gives 42, and an empty table
    ''' gives 1. The report window is regenerated only after the commit succeeds.
    ''' </summary>
    Private Sub InserisciDettaglioReportLineaProduzioneSB()
        Dim DBData As New Odbc.OdbcConnection
        Dim Trans As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Trans = DBData.BeginTransaction
            Dim Chiave As Integer = 1
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_ordprz_detreport"
            Dim cmdTest As New Odbc.OdbcCommand(Sql, DBData, Trans)
            ' Appending "" turns the DBNull that MAX returns on an empty table into "", so Chiave
            ' keeps its starting value of 1.
            Dim vals As String = CStr(cmdTest.ExecuteScalar & "")
            If vals <> "" Then
                Chiave = Integer.Parse(vals) + 1
            End If
            'inserico la chiave attraverso una query SQL
            Sql = "INSERT INTO dt_ordprz_detreport (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql &= "CHIAVE,LINEAPRODUZIONE,DESCRIZIONE,FILTRO)"
            ' The bookkeeping columns get fixed values: INUSE is 0, the in-use user and program
            ' are empty, the timestamp comes from the database clock, and STATO is empty. The key
            ' is concatenated as a literal, and every other value goes through a positional ?
            ' marker.
            Sql &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Sql &= Chiave & ","
            Sql &= "?,"
            Sql &= "?,"
            Sql &= "?)"
            cmdTest = New Odbc.OdbcCommand(Sql, DBData, Trans)
            ' ODBC matches parameters by position, not by name, so these six Add calls must stay
            ' in the same order as the ? markers: user, program, company, line, description,
            ' filter.
            cmdTest.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            cmdTest.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmdTest.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' These values come from the posted request fields. Appending "" stores an absent
            ' field as an empty string instead of null.
            cmdTest.Parameters.AddWithValue("LINEAPRODUZIONE", Request("cercalineaproduzione") & "")
            cmdTest.Parameters.AddWithValue("DESCRIZIONE", Request("descrizione") & "")
            cmdTest.Parameters.AddWithValue("FILTRO", Request("filtro") & "")
            Dim cont As Integer = cmdTest.ExecuteNonQuery
            ' Exactly one row must be inserted. Any other count throws, which rolls back the
            ' transaction, logs the error and skips the window refresh.
            If cont <> 1 Then
                Throw New Exception("er_dt_ordiniproduzione_dettreportsb")
            End If

            ' The connection is closed before the window is regenerated, so the Finally block
            ' finds it closed and does not close it again.
            Trans.Commit()
            DBData.Close()
            GeneraWindowReportLineaProduzione()
        Catch ex As Exception
            ' Trans stays Nothing when the failure happens before BeginTransaction, for example
            ' when Open fails, so a rollback is attempted only when a transaction exists.
            If Not IsNothing(Trans) Then Trans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' The value 0 is ConnectionState.Closed.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the detail row whose key arrives in the request field chiavedett, then regenerates
    ''' the report window.
    ''' </summary>
    Private Sub EliminaDettaglioReportLineaProduzioneSB()
        Try
            Dim cancellarec As New Specialized.StringCollection
            ' Val reads only the leading numeric part, so "15abc" becomes 15. A missing or
            ' non-numeric value becomes 0, which builds the condition CHIAVE=0.
            cancellarec.Add("CHIAVE=" & CLng(Val(Request("chiavedett") & "")))
            ' The returned count must be exactly 1 for the window to be regenerated.
            Dim cont As Integer = Utility.DeleteRecord(Login.DBAziendaString, "dt_ordprz_detreport", cancellarec, True)
            ' A key that matches no row, such as 0, gives a count of 0. The error is then logged
            ' and the window is left as it was.
            If cont <> 1 Then 'il record non è stato eliminato
                Throw New Exception("er_dt_ordiniproduzione_dettreportsb")
            End If
            GeneraWindowReportLineaProduzione()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Tavola Prodotto 09/05/2011"

    ''' <summary>
    ''' Opens the first displayable attachment of the requested product that has the document type
    ''' set in parameter TIPODOCUMENTODISEGNOPRODOTTO. If that parameter is missing or blank,
    ''' nothing happens, and no warning is shown either.
    ''' </summary>
    Private Sub VisualizzaTavolaProdotto()
        Dim DbData As New Odbc.OdbcConnection
        Try
            If ListaParametri.ContainsKey("TIPODOCUMENTODISEGNOPRODOTTO") AndAlso (ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO") & "").Trim <> "" Then
                'nel documentale devo andare a vvedere gli allegati associati al prodotto
                DbData.ConnectionString = Login.DBAziendaString
                DbData.Open()
                ' This flag becomes True once a viewer window has been scheduled. If it is still
                ' False after the loop, the warning window is shown.
                Dim NonCiSono As Boolean = False
                Dim FunzioniDoc As New PWKernel.FunzioniDocumentale(Login)
                ' Attachments are tried in the order RecuperaAllegati returns them. Each branch
                ' that opens a viewer leaves the loop with Exit For, so at most one document is
                ' opened.
                For Each Allegato As PWKernel.FunzioniProdotti.AllegatoProdotto In FunzioniProdotti.RecuperaAllegati(DbData, Request("prodotto"), ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO"), Nothing)
                    'recupero i dati associati alla cartella
                    Dim Documento As PWKernel.FunzioniDocumentale.DocumentProperty = FunzioniDoc.ProprietaDocumento(DbData, Allegato.CodiceDocumento)
                    ' A Codice of 0 or less means the document properties were not found. The
                    ' exception ends the whole loop, so later attachments are not tried and no
                    ' warning window appears.
                    If Documento.Codice <= 0 Then
                        Throw New Exception("er_ProprietaDocumento_" & Allegato.CodiceDocumento)
                    End If
                    ' The document's storage kind decides how a file path for the viewer is
                    ' obtained: a stored local path, a copy extracted from the database, or a path
                    ' returned by the archive.
                    Select Case Documento.TipoPercorso
                        Case PWKernel.FunzioniDocumentale.TipoPercorso.Locale
                            ' A local document with an empty file path opens nothing. The loop
                            ' then moves on to the next attachment.
                            If (Documento.File <> "") Then
                                'visualizzo il risultato
                                Dim openform As New HtmlControls.HtmlGenericControl("SCRIPT")
                                ' The path is encrypted with Utility.CryptData before it goes into
                                ' the fileviewer.aspx query string, while the mime value is passed
                                ' as it is. The script element runs window.open when the page
                                ' renders.
                                openform.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(Documento.File.ToString.Trim) & "&mime=" & Documento.Mime & "');"
                                Me.Controls.Add(openform)
                                NonCiSono = True
                                Exit For
                            End If
                        Case PWKernel.FunzioniDocumentale.TipoPercorso.Database
                            ' The temporary file name is the product code with both kinds of slash
                            ' replaced, so the name cannot form subfolders. For example, product
                            ' AB/12\3 with mime pdf becomes AB_12_3.pdf under the GENERIC physical
                            ' path, because the mime value serves as the extension.
                            Dim NomeFile As String = CStr(Request("prodotto") & "").Replace("\", "_").Replace("/", "_")
                            Dim FileVisualizza As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.PhisicPath, "GENERIC", "", "", 0, "") & NomeFile & "." & Documento.Mime
                            ' Any copy left by an earlier view of the same product is removed, so
                            ' the viewer receives only the file just extracted.
                            If IO.File.Exists(FileVisualizza) Then
                                IO.File.Delete(FileVisualizza)
                            End If
                            ' A failed extraction throws, which ends the loop with nothing opened
                            ' and no warning shown.
                            If Not FunzioniDoc.RecuperaFileFromDatabase(Documento.Codice, FileVisualizza) Then
                                Throw New Exception("er_RecuperaFileFromDatabase")
                            End If
                            'visualizzo il risultato
                            Dim openform As New HtmlControls.HtmlGenericControl("SCRIPT")
                            openform.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(FileVisualizza) & "&mime=" & Documento.Mime & "');"
                            Me.Controls.Add(openform)
                            NonCiSono = True
                            Exit For
                        Case PWKernel.FunzioniDocumentale.TipoPercorso.BaseDatiPWArchivio
                            'visualizzo il risultato
                            'recupero il percorso esatto
                            Dim FileArrivato As String = FunzioniDoc.RecuperaFileFromPWArchivio(Documento) & ""
                            ' A blank path from the archive is treated as a failure and stops the
                            ' loop, just like a missing document.
                            If FileArrivato.Trim = "" Then
                                Throw New Exception("er_RecuperaFileFromPWArchivio_" & Documento.Codice)
                            End If
                            Dim openform As New HtmlControls.HtmlGenericControl("SCRIPT")
                            openform.InnerHtml = "window.open('fileviewer.aspx?file=" & Utility.CryptData(FileArrivato) & "&mime=" & Documento.Mime & "');"
                            Me.Controls.Add(openform)
                            NonCiSono = True
                            Exit For
                    End Select
                Next
                ' The connection is closed before the warning window is built. The Finally block
                ' closes it only when an exception left it open.
                DbData.Close()
                ' This point is reached only when the loop finished without opening anything. That
                ' happens when there are no attachments or only local ones with empty paths.
                If Not NonCiSono Then
                    'segnalo l'avviso che non esiste nessun documento associato a questo prodotto
                    Dim Finestra As New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_nessundocumentoassociato", Request, "", "", "", "", "", "")
                    Me.Controls.Add(Finestra)
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbData.State <> Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Sub

#End Region

#Region "Tavola Prodotto 07/07/2011"

    ''' <summary>
    ''' Runs GeneraReportDistinta first and VisualizzaTavolaProdotto second. If the first throws,
    ''' the drawing is not opened and the error is logged here.
    ''' </summary>
    Private Sub VisualizzaTavolaDistinta()
        Dim DbData As New Odbc.OdbcConnection
        Try
            GeneraReportDistinta()
            VisualizzaTavolaProdotto()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbData.State <> Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Sub
#End Region

#Region "Pause"

    ''' <summary>
    ''' Builds the popup listing the pauses of the recording given by the request field
    ''' chiaverilevazione, inside the container named by the request field container2. The window
    ''' content is filled before the window is added to the control.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaPause()
        Try
            'apro una finestra per la visualizzazione delle pause
            Dim Window As New WebWindow.WebWindow(Login, "windowvisualizzapause", True, Request("container2"))
            ' When Language has no translation, the key itself is shown as the caption. Every
            ' caption in this control follows this pattern.
            If Language.ContainsKey("pause") Then
                Window.Title = Language("pause")
            Else
                Window.Title = "pause"
            End If
            Window.Width = 800
            Window.Height = 300
            'carico il dati all'interno della finestra 
            GeneraWindowVisualizzaPause_Tabella(Window)
            With Window
                ' The ids in this close script must match the ids given to the two KeyboardManager
                ' controls below. Otherwise closing the window would not deactivate their key
                ' lists.
                .OnCloseWindow += "DeActivateActionKeyList('windowvisualizzapause');DeActivateFunctionKeyList('toolwindowvisualizzapause');"
            End With
            Me.Controls.Add(Window)
            'devo attivare i tasti funzionali
            Dim KeyboardAction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowvisualizzapause")
            Me.Controls.Add(KeyboardAction)
            Dim KeyboardFunction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowvisualizzapause")
            Me.Controls.Add(KeyboardFunction)
            ' Two empty divs with the fixed ids Container4 and Container5 are added after the
            ' window, in the same way as in the defects window.
            Dim container4 As New HtmlControls.HtmlGenericControl("DIV")
            container4.ID = "Container4"
            Me.Controls.Add(container4)
            Dim container5 As New HtmlControls.HtmlGenericControl("DIV")
            container5.ID = "Container5"
            Me.Controls.Add(container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the time recording, writes its header, then builds a four-column grid with one row per
    ''' pause and a final spacer row. The column widths total 900 pixels.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaPause_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DbData As New Odbc.OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            'recupero i dati della rilevazione
            Dim Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = FunzioniOrdiniProduzione.RecuperaRilevazioneOre(DbData, Request("chiaverilevazione"))
            ' A missing recording throws before the header is added, so the window stays empty and
            ' only the log records the error.
            If Rilevazione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre")
            End If
            'inserisco i valori intestazione rilevazione
            GeneraWindowVisualizzaPause_Tabella_Intestazione(Window, Rilevazione)
            'creo la tabella
            Dim Riferimento As New Table
            Riferimento.Width = Unit.Percentage(100)
            Riferimento.CssClass = "CoolGrid"
            Dim CellaDati As TableCell = Nothing
            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"
            Dim Cella As New TableHeaderCell
            Cella.Width = Unit.Pixel(150)
            If Language.ContainsKey("inizio") Then
                Cella.Text = Language("inizio")
            Else
                Cella.Text = "inizio"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(150)
            If Language.ContainsKey("fine") Then
                Cella.Text = Language("fine")
            Else
                Cella.Text = "fine"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(50)
            If Language.ContainsKey("totale") Then
                Cella.Text = Language("totale")
            Else
                Cella.Text = "totale"
            End If
            Riga.Cells.Add(Cella)
            Cella = New TableHeaderCell
            Cella.Width = Unit.Pixel(550)
            If Language.ContainsKey("motivazione") Then
                Cella.Text = Language("motivazione")
            Else
                Cella.Text = "motivazione"
            End If
            Riga.Cells.Add(Cella)
            'aggiungo la riga
            Riferimento.Rows.Add(Riga)
            'adesso recupero tutto le pause a partire dalla rilevazione appena recuperata
            Dim Pause As ArrayList = FunzioniOrdiniProduzione.RecuperaPauseRilevazioniDaChiaveRilevazione(DbData, Rilevazione.Chiave)
            ' Pauses are looked up by the key of the loaded recording, not by the raw request
            ' value.
            For Each Pausa As PWKernel.FunzioniOrdiniProduzione.PausaRilevazioneOre In Pause
                'carico i dati all'interno nella window
                Riga = New TableRow
                'carico le celle
                'carico l'inizio
                CellaDati = New TableCell
                ' In this format "/" is replaced by the current culture's date separator, while
                ' the "." between hours and minutes is written literally.
                CellaDati.Text = Pausa.DataOraInizio.ToString("dd/MM/yyyy HH.mm")
                Riga.Cells.Add(CellaDati)
                'carico la fine
                CellaDati = New TableCell
                CellaDati.Text = Pausa.DataOraFine.ToString("dd/MM/yyyy HH.mm")
                Riga.Cells.Add(CellaDati)
                CellaDati = New TableCell
                'carico il totale solo se presente
                If Pausa.TotaleOre > 0 Then
                    CellaDati.Text = Pausa.TotaleOre.ToString("N")
                End If
                Riga.Cells.Add(CellaDati)
                CellaDati = New TableCell
                'carico la motivazione
                CellaDati.Text = Utility.GetCodeValue(DbData, "an_prz_pause", Pausa.Motivazione, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Riga.Cells.Add(CellaDati)
                'aggiungo la riga
                Riferimento.Rows.Add(Riga)
            Next
            'inserisco ancora uno spazio per lasciare il link con i bottoni
            Riga = New TableRow
            ' The spacer spans all four columns, so the grid ends with a blank full-width row.
            CellaDati = New TableCell
            CellaDati.ColumnSpan = 4
            CellaDati.Text = "&nbsp;"
            Riga.Cells.Add(CellaDati)
            'aggiungo la riga
            Riferimento.Rows.Add(Riga)
            Window.Controls.Add(Riferimento)
            DbData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbData.State <> Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a two-column table to the window. Its first row holds an icon whose CSS class comes
    ''' from Login.Icona, next to the localized explanation. Its second row spans both columns and
    ''' shows the recording's start and end times.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaPause_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ByVal Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre)
        Try
            'creo le label che contengono le informazioni 
            Dim TabellaVisualizza As New Table
            TabellaVisualizza.CssClass = "WhiteTable"
            TabellaVisualizza.Width = Unit.Percentage(100)
            TabellaVisualizza.CellPadding = 3
            TabellaVisualizza.CellSpacing = 3
            Dim riga As TableRow
            Dim cella As TableCell
            'creo la riga per le informazioni
            riga = New TableRow
            cella = New TableCell
            cella.Width = Unit.Pixel(60)
            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv " & Login.Icona)
            cella.Controls.Add(Div)
            riga.Cells.Add(cella)
            cella = New TableCell
            If Language.ContainsKey("spiegazionevisualizzapause") Then
                cella.Text = Language("spiegazionevisualizzapause")
            Else
                cella.Text = "spiegazionevisualizzapause"
            End If
            riga.Cells.Add(cella)
            TabellaVisualizza.Rows.Add(riga)
            'creo una cella per visualizzare i dati della rilevazione
            riga = New TableRow
            cella = New TableCell
            cella.CssClass = "BoldBlueCell"
            cella.ColumnSpan = 2
            ' This sentence is fixed Italian text, not a Language lookup, and its times use the
            ' same format as the pause rows.
            cella.Text = "<BR>Rilevazione dal " & Rilevazione.DataOraInizio.ToString("dd/MM/yyyy HH.mm") & " al " & Rilevazione.DataOraFine.ToString("dd/MM/yyyy HH.mm")
            cella.Text &= "<BR><BR>"
            riga.Cells.Add(cella)
            TabellaVisualizza.Rows.Add(riga)
            Window.Controls.Add(TabellaVisualizza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region

#Region "Difettosita"

    ''' <summary>
    ''' Builds the popup listing the defects of one production order in the same way as the pause
    ''' window. Its ids are windowvisualizzadifettosita and toolwindowvisualizzadifettosita, and
    ''' they must match those in the close script.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaDifettosita()
        Try
            'apro una finestra per la visualizzazione della difettosità per un singolo ordine
            Dim Window As New WebWindow.WebWindow(Login, "windowvisualizzadifettosita", True, Request("container2"))
            If Language.ContainsKey("difettosita") Then
                Window.Title = Language("difettosita")
            Else
                Window.Title = "difettosita"
            End If
            Window.Width = 800
            Window.Height = 300
            'carico il dati all'interno della finestra 
            GeneraWindowVisualizzaDifettosita_Tabella(Window)
            With Window
                ' The window ids in this script must match the ids given to the two
                ' KeyboardManager controls added below.
                .OnCloseWindow += "DeActivateActionKeyList('windowvisualizzadifettosita');DeActivateFunctionKeyList('toolwindowvisualizzadifettosita');"
            End With
            Me.Controls.Add(Window)
            'devo attivare i tasti funzionali
            Dim KeyboardAction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowvisualizzadifettosita")
            Me.Controls.Add(KeyboardAction)
            Dim KeyboardFunction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowvisualizzadifettosita")
            Me.Controls.Add(KeyboardFunction)
            Dim container4 As New HtmlControls.HtmlGenericControl("DIV")
            container4.ID = "Container4"
            Me.Controls.Add(container4)
            Dim container5 As New HtmlControls.HtmlGenericControl("DIV")
            container5.ID = "Container5"
            Me.Controls.Add(container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out a three-column table: a blue full-width bar, then a row with a 100-pixel empty
    ''' cell, the 600-pixel scroll table of defects and another 100-pixel empty cell, then a spacer
    ''' row. One connection is opened here and passed to the body builder.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaDifettosita_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim DbData As New Odbc.OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            'inserisco i valori intestazione
            GeneraWindowVisualizzaDifettosita_Tabella_Intestazione(Window)
            'creo la tabella
            Dim Appoggio As New Table
            Appoggio.Width = Unit.Percentage(100)
            Appoggio.CssClass = "InTable"
            Dim Riga As TableRow
            Dim Cella As TableCell = Nothing
            'carico il blue bar per lasciare dallo scroll ed il resto
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.ColumnSpan = 3
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)
            Appoggio.Rows.Add(Riga)
            Riga = New TableRow
            'creo una mini tabella per lo scrollo dei dati
            'aggiungo la cella iniziale
            Cella = New TableCell
            Cella.Width = Unit.Pixel(100)
            Cella.Text = ""
            Riga.Cells.Add(Cella)
            'aggiungo la tabella delle difettosità scrollabile
            Cella = New TableCell
            Cella.Width = Unit.Pixel(600)
            ' Starts at 0 because the body builder adds to this total by reference and never
            ' resets it.
            Dim TotaleDiffetosita As Decimal = 0
            ' The scroll table is tied to this control's ClientID under the id scrolldifettosita.
            Dim Scroll As New ControlliGrafici.ScrollTable(Login, ClientID, "scrolldifettosita", 130, True, 600, True, True)
            Scroll.Header = GeneraWindowVisualizzaDifettosita_Tabella_Header()
            ' The body must be built before the footer, because building it fills
            ' TotaleDiffetosita, which is then passed to the footer. Swapping the two lines would
            ' pass 0.
            Scroll.Body = GeneraWindowVisualizzaDifettosita_Tabella_Dati(DbData, TotaleDiffetosita)
            Scroll.Footer = GeneraWindowVisualizzaDifettosita_Tabella_Totale(TotaleDiffetosita)
            Cella.Controls.Add(Scroll)
            Riga.Cells.Add(Cella)
            ' aggiungo la cella finale
            Cella = New TableCell
            Cella.Width = Unit.Pixel(100)
            Cella.Text = ""
            Riga.Cells.Add(Cella)
            'aggiungo la riga
            Appoggio.Rows.Add(Riga)
            'inserisco ancora uno spazio per lasciare il link con i bottoni
            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 3
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)
            Appoggio.Rows.Add(Riga)
            Window.Controls.Add(Appoggio)
            DbData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DbData.State <> Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds the icon and the localized explanation row above the defects table, using the same
    ''' layout as the pause header but without a recording line.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaDifettosita_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            'creo le label che contengono le informazioni 
            Dim TabellaVisualizza As New Table
            TabellaVisualizza.CssClass = "WhiteTable"
            TabellaVisualizza.Width = Unit.Percentage(100)
            TabellaVisualizza.CellPadding = 3
            TabellaVisualizza.CellSpacing = 3
            Dim riga As TableRow
            Dim cella As TableCell
            'creo la riga per le informazioni sull'ordine
            riga = New TableRow
            cella = New TableCell
            cella.Width = Unit.Pixel(60)
            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv " & Login.Icona)
            cella.Controls.Add(Div)
            riga.Cells.Add(cella)
            cella = New TableCell
            If Language.ContainsKey("spiegazionedifettositaordine") Then
                cella.Text = Language("spiegazionedifettositaordine")
            Else
                cella.Text = "spiegazionedifettositaordine"
            End If
            riga.Cells.Add(cella)
            TabellaVisualizza.Rows.Add(riga)
            Window.Controls.Add(TabellaVisualizza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the single header row. Its 80% and 20% column widths match the widths of the body
    ''' cells, so the columns line up inside the scroll table. On error it returns Nothing, which
    ''' then becomes the scroll table's header.
    ''' </summary>
    Private Function GeneraWindowVisualizzaDifettosita_Tabella_Header() As Table
        Try
            Dim riferimento As New Table
            riferimento.CssClass = "HeaderTable"
            riferimento.Width = Unit.Percentage(100)
            riferimento.CellPadding = 0
            riferimento.CellSpacing = 0
            'creo l'header unico del DataView
            Dim Riga As New TableRow
            Riga.CssClass = "HeaderRow"
            'creo la prima colonna
            With Riga
                Dim Cella As New TableHeaderCell
                Cella.Width = Unit.Percentage(80)
                If Language.ContainsKey("difettosita") Then
                    Cella.Text = Language("difettosita")
                Else
                    Cella.Text = "difettosita"
                End If
                .Cells.Add(Cella)
                Cella = New TableHeaderCell
                Cella.Width = Unit.Percentage(20)
                If Language.ContainsKey("numero") Then
                    Cella.Text = Language("numero")
                Else
                    Cella.Text = "numero"
                End If
                .Cells.Add(Cella)
            End With
            'aggiungo la riga
            riferimento.Rows.Add(Riga)
            Return riferimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one row per defect of the order given by the request field chiaveordine, and adds each
    ''' count to Totale. The table is then padded with blank rows up to nine rows in all.
    ''' </summary>
    Private Function GeneraWindowVisualizzaDifettosita_Tabella_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Totale As Decimal) As Table
        Try
            Dim Corpo As New Table
            Corpo.CssClass = "CoolGrid"
            Corpo.Width = Unit.Percentage(100)
            Corpo.CellPadding = 0
            Corpo.CellSpacing = 0
            'recupero tutte le difettosità dell'ordine di produzione
            Dim Contatore As Integer = 0
            ' The connection is the caller's open one. This function neither opens nor closes it.
            For Each Difettosita As PWKernel.FunzioniOrdiniProduzione.Difettosita In FunzioniOrdiniProduzione.RecuperaDifettositaOrdine(DBData, Request("chiaveordine"))
                'preparo la visualizzazione della tabella 
                Dim Riga As New TableRow
                Riga.CssClass = "WhiteRow"
                Dim Cella As TableCell
                Cella = New TableCell()
                Cella.Width = Unit.Percentage(80)
                ' The cell shows the code, a dash, and the description from an_prz_difetti. For
                ' example, with code D1 and description Graffio, the text is D1 - Graffio. A
                ' missing description leaves only the code and the dash.
                Cella.Text = Difettosita.CodiceDifettosita & " - " & Utility.GetCodeValue(DBData, "an_prz_difetti", Difettosita.CodiceDifettosita, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                Riga.Cells.Add(Cella)
                Cella = New TableCell()
                Cella.Width = Unit.Percentage(20)
                ' The count is right-aligned so the numbers line up under the number header.
                Cella.HorizontalAlign = HorizontalAlign.Right
                Cella.Text = Difettosita.NumeroDifettosita
                ' Totale is passed by reference, so each count accumulates into the caller's
                ' variable. If an exception occurs, the rows added so far stay in the total.
                Totale += Difettosita.NumeroDifettosita
                Riga.Cells.Add(Cella)
                Corpo.Rows.Add(Riga)
                Contatore += 1
            Next
            'aggiungo i record finto per arrivare a 9
            For i As Integer = Contatore To 8
                Dim Riga As New TableRow
                Riga.CssClass = "WhiteRow"
                Dim Cella As TableCell
                Cella = New TableCell()
                Cella.Width = Unit.Percentage(80)
                Cella.Text = "&nbsp;"
                Riga.Cells.Add(Cella)
                Cella = New TableCell()
                Cella.Width = Unit.Percentage(20)
                Cella.Text = "&nbsp;"
                Riga.Cells.Add(Cella)
                Corpo.Rows.Add(Riga)
            Next
            Return Corpo
        Catch ex As Exception
            ' On error the caller receives Nothing for the body, and Totale keeps whatever was
            ' summed before the failure.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
