' Prints production-order documents, opens a single order as a PDF, and builds two popup windows
' for the order operations control. For printing, each order key in the request gets its document
' created once, then is queued to printers once per requested label unit, all inside one ODBC
' transaction that is committed only after every order succeeds. The PDF path loads one order,
' renders it through PWReport, and adds a script that opens the file viewer. The legend and
' specifications windows are WebWindow popups tied by name to a pair of keyboard managers and
' added to this control's Controls. Every routine reads its inputs from Request fields and
' Language keys, and logs failures with Utility.LogRecord.
#Region " Imports "

Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniStampe
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWReport
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel.FunzioniMagazzino
Imports WebWindow.WebWindow
Imports PWKernel.FunzioniAziende
Imports PWKernel.FunzioniPratiche
Imports PWKernel
Imports Newtonsoft.Json
Imports Siberix.ReportWriter
Imports Siberix.ReportWriter.ReportWriter
Imports Siberix.ReportWriter.Task
Imports ControlliGrafici.KeyboardManager
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing
#End Region

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Data Structures"

#End Region


#Region " StampaDistintaPrz "

    ''' <summary>
    ''' Stampa le distinte di Prz degli Ordini di Produzione selezionati 
    ''' </summary>
    Private Sub StampaDistintaPrz()
        ' DBData carries the transaction used for report creation and queue inserts. DBDati is a
        ' second connection on the same connection string, used for reads outside the transaction.
        Dim DBData As New OdbcConnection
        Dim OdbcTrans As OdbcTransaction = Nothing
        Dim DBDati As New OdbcConnection

        Try
            'Connessione al db
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' A single transaction covers every order in the batch, so a failure on any order also
            ' rolls back what was queued for earlier orders.
            OdbcTrans = DBData.BeginTransaction

            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()

            Dim QtaStampate As Decimal = 0
            Dim QtaEtich As Integer = 0

            Dim ConfigurazioneStampa As ArrayList = Nothing

            Dim OrdProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

            Dim GeneraDoc As Boolean = False
            Dim ConfigurazioniToPrint As ArrayList = Nothing

            Dim FilePathDistinta As String

            Dim DocumentProperty As PWKernel.FunzioniDocumentale.DocumentProperty

            ' keyordini is a comma-separated list of order keys, and blank or literal "null"
            ' entries are skipped. For example, "12,,null,15" processes 12 and 15 only. A
            ' non-numeric entry makes CInt throw, which aborts and rolls back the whole batch.
            For Each CodOrd As String In CStr(Request("keyordini") & "").Trim.Split(CChar(","))
                ConfigurazioniToPrint = New ArrayList()
                If CStr(CodOrd & "").Trim <> "" AndAlso CStr(CodOrd & "").Trim <> "null" Then
                    OrdProd = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBDati, CInt(CodOrd), False, ModalitaRestituzioneNota.Nessuna)
                    ' A key that does not resolve to an order with a positive Chiave throws with
                    ' the key in the message. That message is later passed to VaiRicercaOrdine.
                    If Not OrdProd.Chiave > 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & CodOrd)
                    End If
                    ' The document is created once per order, within the transaction. An empty
                    ' path skips the order silently with nothing queued and no error. The value is
                    ' passed through Utility.DecryptData before it is queued.
                    FilePathDistinta = CreaReportDistinta(DBData, OdbcTrans, CInt(CodOrd))
                    If CStr(FilePathDistinta & "").Trim = "" Then
                        Continue For
                    End If


                    'cerco configurazione stampe
                    ConfigurazioneStampa = FunzioniStampe.RecuperaConfigurazioni(DBDati, Tipologia.PrzP, "", CStr(OrdProd.CodiceProdotto & "").Trim, 0, "", Login.Utente, CStr(Request("findformato") & "").Trim, CStr(Request("findstampante") & "").Trim)
                    ' Configurations are looked up by PrzP type, product code, user and the
                    ' optional findformato/findstampante filters. With no configurations, nothing
                    ' is selected and the order queues nothing.
                    If Not ConfigurazioneStampa Is Nothing AndAlso Not ConfigurazioneStampa Is System.DBNull.Value AndAlso ConfigurazioneStampa.Count > 0 Then
                        For Each ConfigStampa As ConfigurazioneStampa In ConfigurazioneStampa

                            ' numetichtostamp_{order}_{config} is the number of rows shown for a
                            ' configuration. Integer.Parse throws on an empty or missing value,
                            ' which rolls back the batch.
                            Dim numcopieWnd As Integer = Integer.Parse(CStr(Request("numetichtostamp_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave) & "").Trim)
                            For z As Integer = 1 To numcopieWnd
                                ' Reset on every row, so an empty qtaetich on one row does not
                                ' inherit the previous row's quantity.
                                QtaEtich = 0

                                If CStr(Request("qtaetich_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave & "_" & z) & "").Trim <> "" Then
                                    QtaEtich = Integer.Parse(Request("qtaetich_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave & "_" & z))
                                End If
                                ' The first pass only selects configurations. A configuration is
                                ' selected when at least one row has a positive quantity and a
                                ' non-blank printer, and its stampa flag parses to True.
                                ' Boolean.Parse throws on text other than True or False.
                                If QtaEtich > 0 Then

                                    If CStr(Request("stampante_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave & "_" & z) & "").Trim <> "" Then
                                        If CStr(Request("stampa_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave) & "").Trim <> "" Then
                                            If Boolean.Parse(CStr(Request("stampa_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave) & "").Trim) Then
                                                ' The list is recreated for each order, and Contains
                                                ' keeps each configuration key at most once even
                                                ' when several rows qualify.
                                                If Not ConfigurazioniToPrint.Contains(ConfigStampa.Chiave) Then
                                                    ConfigurazioniToPrint.Add(ConfigStampa.Chiave)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If

                    ' The second pass does the queuing, and it runs only for orders where the
                    ' first pass selected something.
                    If ConfigurazioniToPrint.Count > 0 Then
                        If Not ConfigurazioneStampa Is Nothing AndAlso Not ConfigurazioneStampa Is System.DBNull.Value AndAlso ConfigurazioneStampa.Count > 0 Then
                            ' Besides being selected, a configuration is queued only when its
                            ' AutoStampa is neither NonStamp nor ManGes. AndAlso binds tighter
                            ' than OrElse, so the final equality is tested on its own.
                            For Each ConfigStampa As ConfigurazioneStampa In ConfigurazioneStampa
                                ' SVILUPPO 3349 Do not print if auto print is NO
                                If ConfigurazioniToPrint.Contains(ConfigStampa.Chiave) AndAlso (ConfigStampa.AutoStampa <> EnumAutoStampa.NonStamp AndAlso ConfigStampa.AutoStampa <> EnumAutoStampa.ManGes OrElse ConfigStampa.AutoStampa = EnumAutoStampa.AutoStampa) Then
                                    Dim numcopieWnd As Integer = Integer.Parse(CStr(Request("numetichtostamp_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave) & "").Trim)
                                    For z As Integer = 1 To numcopieWnd
                                        ' This pass repeats for every row 1 to numcopieWnd, not
                                        ' only the rows that passed the checks in the first pass.
                                        ' A row with an empty qtaetich value queues no copies, as
                                        ' in the first pass.
                                        Dim NumCopie As Integer = 0
                                        If CStr(Request("qtaetich_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave & "_" & z) & "").Trim <> "" Then
                                            NumCopie = Integer.Parse(CStr(Request("qtaetich_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave & "_" & z) & "").Trim)
                                        End If
                                        ' One insert per unit of quantity, each to the printer
                                        ' named on the same row. For example, qtaetich_12_5_2 = 3
                                        ' with stampante_12_5_2 = P1 queues three entries for
                                        ' order 12, configuration 5, on P1. A zero or negative
                                        ' quantity queues none.
                                        For w As Integer = 1 To NumCopie
                                            ' The queue entry carries the configuration key, its
                                            ' print queue and its label-increment flag. A False
                                            ' return throws and rolls back everything queued so
                                            ' far.
                                            If Not FunzioniStampe.InserisciDocumentoDaStampare(DBData, OdbcTrans, Utility.DecryptData(FilePathDistinta), CStr(Request("stampante_" & OrdProd.Chiave & "_" & ConfigStampa.Chiave & "_" & z) & "").Trim, "", 0, Tipologia.PrzP, 1, 0, ConfigStampa.Chiave, 0, 0, ConfigStampa.CodaStampa, ConfigStampa.IncrementaEtich, "") Then
                                                Throw New Exception("er_InserisciDocumentoDaStampareDistintaOrdPRz_" & CodOrd)
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ' Reached only after every order has been processed without an exception, so either
            ' the whole batch is committed or none of it.
            OdbcTrans.Commit()

            DBData.Close()
            DBDati.Close()

            ' VaiRicercaOrdine receives an empty string on success. On failure it receives the
            ' exception message, e.g. an er_... key built above.
            VaiRicercaOrdine("")
        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' OdbcTrans is still Nothing when opening DBData or beginning the transaction failed,
            ' so there is nothing to roll back.
            If Not OdbcTrans Is Nothing Then
                OdbcTrans.Rollback()
            End If
            VaiRicercaOrdine(ex.Message)
        Finally
            ' The Finally block runs on both paths. The state check avoids closing a connection
            ' that the success path already closed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try

    End Sub


#End Region


#Region "Stampa"

    ''' <summary>
    ''' Works on the single order key in chiaveordine, using the RecuperaRigaOrdineProduzione
    ''' overload that takes no connection. Every failure, including a non-numeric key, is only
    ''' logged, so no viewer opens and the user gets no message.
    ''' </summary>
    Private Sub StampaPDFOrdine()


        Dim FilePath As String = ""

        Try
            Dim CartellaSorgente As String = Server.MapPath("Applications\GestioneOrdiniVendita\Dictionary")

            Dim ChiaveOrdine As String = Request("chiaveordine") & ""
            Dim OrdProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione

            OrdProd = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(CInt(ChiaveOrdine), False, ModalitaRestituzioneNota.Nessuna)

            If Not OrdProd.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ChiaveOrdine)
            End If
            Dim DictLanguagePrint As Dictionary(Of String, String) = Language
            Dim objName As Object
            Dim Parametri As Hashtable

            ' Only the presence of MODALITASTAMPA is required here; its value is not read by this
            ' method.
            If Not Login.ParametriAziendali.ContainsKey("MODALITASTAMPA") Then

                Throw New Exception("er_MODALITASTAMPA")

            End If
            Parametri = New Hashtable

            ' The report's Barcode parameter is the order number, not the order key.
            Parametri.Add("Barcode", OrdProd.NumeroOrdine)

            objName = ChiaveOrdine

            Dim objPrint As New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
            ' The file name is "OrdPrz_" plus the key filtered by ValidateString in FileName mode.
            ' The order key itself is passed as objName to the Produzione.rdlc report.
            FilePath = objPrint.GeneraPDF(PWReport.PWReport.TipoStampa.OrdineProduzione, "Produzione.rdlc", Login.Lingua, CInt(Login.NazioneAzienda), objName, "OrdPrz_" & Utility.ValidateString(ChiaveOrdine, MatchType.FileName), True, Parametri, "", "")

            ' An empty path from GeneraPDF is treated as a failure and only logged.
            If FilePath.Trim = "" Then

                Throw New Exception("er_GeneraStampa_OrdVendita_" & ChiaveOrdine)

            End If

            ' The script is rendered with the control and opens fileviewer.aspx with the generated
            ' path and mime=pdf in a new browser window.
            Dim builder As New HtmlGenericControl("SCRIPT")
            builder.InnerHtml = "window.open('fileviewer.aspx?file=" & FilePath & "&mime=pdf');"
            Me.Controls.Add(builder)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try
    End Sub


#End Region


#Region "Sviluppo 4808"

#Region "WindowLegendaSchedulazione"

    ''' <summary>
    ''' Builds the scheduling legend popup: the header row first, then the body table, then the
    ''' keyboard managers. Any exception is logged and the window is not added.
    ''' </summary>
    Private Sub GeneraWindowLegendaSchedulazione()

        Dim DBData As New OdbcConnection

        Try
            'Connessione al db
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The name windowlegendasched is also used by OnCloseWindow and the action keyboard
            ' manager below, so the three must stay identical. The container comes from the
            ' container2 request field.
            Dim Window As New WebWindow.WebWindow(Login, "windowlegendasched", True, CStr(Request("container2")))
            ' As in the other windows, a missing Language key falls back to showing the key
            ' itself.
            Window.Title = If(Language.ContainsKey("windowlegendasched"), Language.Item("windowlegendasched"), "windowlegendasched")
            Window.Width = 1000
            Window.Height = 400

            'Generale Intestazione
            GeneraWindowLegendaSchedulazione_Intestazione(Window)

            'Generale Body
            GeneraWindowLegendaSchedulazione_Body(Window, DBData)

            ' Closing the window deactivates the action list registered as windowlegendasched and
            ' the function list registered as toolwindowlegendasched.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowlegendasched');DeActivateFunctionKeyList('toolwindowlegendasched');"
            Me.Controls.Add(Window)

            '---------enter-----------
            Dim ActionKeyList As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the client element whose id is this control's ClientID followed by
            ' _ButtonConferma.
            ActionKeyList.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim ActionKeyList2 As New ControlliGrafici.KeyboardManager(Login, ActionKeyList, "windowlegendasched")
            Me.Controls.Add(ActionKeyList2)

            ' The function key list is created empty, but it is still registered so the close
            ' handler has a toolwindowlegendasched list to deactivate.
            Dim FunctionKeyListWindowLegendaSch As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowlegendasched")
            Me.Controls.Add(FunctionKeyListWindowLegendaSch)

            'CloseConnectionDB
            DBData.Close()

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Adds a one-row, full-width table: a 60px cell holding the user's icon class, and a BlueCell
    ''' with the spiegazionelegendasched text. Errors are only logged, so the window can still open
    ''' without its header.
    ''' </summary>
    Private Sub GeneraWindowLegendaSchedulazione_Intestazione(ByVal Window As WebWindow.WebWindow)

        Try

            Dim tbl As New Web.UI.WebControls.Table
            tbl.CssClass = "WhiteTable"
            tbl.Width = Web.UI.WebControls.Unit.Percentage(100)

            Dim row As New Web.UI.WebControls.TableRow

            Dim cellIcon As New Web.UI.WebControls.TableCell
            cellIcon.Width = Web.UI.WebControls.Unit.Pixel(60)
            Dim cellDivicona As New Web.UI.HtmlControls.HtmlGenericControl("DIV")
            cellDivicona.Attributes.Add("Class", "IconDivMedium " & Login.Icona)
            cellIcon.Controls.Add(cellDivicona)
            row.Cells.Add(cellIcon)

            Dim cell As New Web.UI.WebControls.TableCell
            cell.CssClass = "BlueCell"
            If Language.ContainsKey("spiegazionelegendasched") Then
                cell.Text = Language.Item("spiegazionelegendasched")
            Else
                cell.Text = "spiegazionelegendasched"
            End If
            row.Cells.Add(cell)
            tbl.Rows.Add(row)

            Window.Controls.Add(tbl)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

    'per ogni riga saranno 4 colonne
    Private Sub GeneraWindowLegendaSchedulazione_Body(ByVal Window As WebWindow.WebWindow, ByRef DBData As OdbcConnection)

        ' The body grid is 350px tall. After the title row, the first data row sets column widths
        ' of 40/20/20/20 percent: an empty label column, then completato, tempoattrezzaggio and
        ' inattesa.
        Dim tbl As New Web.UI.WebControls.Table
        tbl.CssClass = "WhiteTable"
        tbl.Width = Web.UI.WebControls.Unit.Percentage(100)
        tbl.Height = Web.UI.WebControls.Unit.Pixel(350)

        Dim row As New Web.UI.WebControls.TableRow
        Dim cell As Web.UI.WebControls.TableCell

        cell = New Web.UI.WebControls.TableCell
        cell.ColumnSpan = 4
        cell.CssClass = "BlueCell"
        cell.Text = If(Me.Language.ContainsKey("colori"), Me.Language.Item("colori"), "colori")
        row.Cells.Add(cell)
        tbl.Rows.Add(row)

        row = New Web.UI.WebControls.TableRow
        ' Each data row is 20% of the table height.
        row.Height = Web.UI.WebControls.Unit.Percentage(20)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(40)
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.Text = If(Me.Language.ContainsKey("completato"), Me.Language.Item("completato"), "completato")
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.Text = If(Me.Language.ContainsKey("tempoattrezzaggio"), Me.Language.Item("tempoattrezzaggio"), "tempoattrezzaggio")
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.Text = If(Me.Language.ContainsKey("inattesa"), Me.Language.Item("inattesa"), "inattesa")
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
        row.Cells.Add(cell)
        tbl.Rows.Add(row)

        row = New Web.UI.WebControls.TableRow
        row.Height = Web.UI.WebControls.Unit.Percentage(20)
        ' Each state row has a label, then three colour samples. Their CSS classes are ProdSched
        ' plus a state (here NoManc) plus a shade. CellaInfoColoreScuro sits under completato,
        ' CellaInfoColoreAttr under tempoattrezzaggio and CellaInfoColore under inattesa.
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(40)
        cell.Text = If(Me.Language.ContainsKey("ordinenomancanti"), Me.Language.Item("ordinenomancanti"), "ordinenomancanti")
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched NoManc CellaInfoColoreScuro"
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched NoManc CellaInfoColoreAttr"
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched NoManc CellaInfoColore"
        row.Cells.Add(cell)
        tbl.Rows.Add(row)

        row = New Web.UI.WebControls.TableRow
        row.Height = Web.UI.WebControls.Unit.Percentage(20)
        ' Same three-shade pattern with state class MancSett.
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(40)
        cell.Text = If(Me.Language.ContainsKey("ordinemancantisettimana"), Me.Language.Item("ordinemancantisettimana"), "ordinemancantisettimana")
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancSett CellaInfoColoreScuro"
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancSett CellaInfoColoreAttr"
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancSett CellaInfoColore"
        row.Cells.Add(cell)
        tbl.Rows.Add(row)

        row = New Web.UI.WebControls.TableRow
        row.Height = Web.UI.WebControls.Unit.Percentage(20)
        ' Same pattern with state class MancOrdRis.
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(40)
        cell.Text = If(Me.Language.ContainsKey("ordinemancanticonappr"), Me.Language.Item("ordinemancanticonappr"), "ordinemancanticonappr")
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancOrdRis CellaInfoColoreScuro"
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancOrdRis CellaInfoColoreAttr"
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancOrdRis CellaInfoColore"
        row.Cells.Add(cell)
        tbl.Rows.Add(row)

        row = New Web.UI.WebControls.TableRow
        row.Height = Web.UI.WebControls.Unit.Percentage(20)
        ' Same pattern with state class MancOrd; the shade order must match the header row above.
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(40)
        cell.Text = If(Me.Language.ContainsKey("ordinemancanti"), Me.Language.Item("ordinemancanti"), "ordinemancanti")
        cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
        cell.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancOrd CellaInfoColoreScuro"
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancOrd CellaInfoColoreAttr"
        row.Cells.Add(cell)
        cell = New Web.UI.WebControls.TableCell
        cell.Width = Web.UI.WebControls.Unit.Percentage(20)
        cell.CssClass = "ProdSched MancOrd CellaInfoColore"
        row.Cells.Add(cell)
        tbl.Rows.Add(row)


        ' Section title for the icon legend, spanning all four columns like the colour title.
        row = New Web.UI.WebControls.TableRow
        cell = New Web.UI.WebControls.TableCell
        cell.ColumnSpan = 4
        cell.CssClass = "BlueCell"
        cell.Text = If(Me.Language.ContainsKey("icone"), Me.Language.Item("icone"), "icone")
        row.Cells.Add(cell)
        tbl.Rows.Add(row)

        tbl.Rows.Add(row)

        ' Final row: the CartelloAttenzione icon and its description are shown side by side using
        ' inline-block, with horizontal padding around the icon.
        row = New Web.UI.WebControls.TableRow
        cell = New Web.UI.WebControls.TableCell
        cell.ColumnSpan = 4
        Dim pnlIcnPres As New Web.UI.WebControls.Panel With {
            .CssClass = "Icona CartelloAttenzione"
        }
        pnlIcnPres.Style.Item("display") = "inline-block"
        pnlIcnPres.Style.Item("vertical-align") = "top"
        pnlIcnPres.Style.Item("padding") = "0 2em"
        cell.Controls.Add(pnlIcnPres)

        Dim divlegendacollegato As New Web.UI.HtmlControls.HtmlGenericControl("div")
        ' The translated text is set as InnerHtml, so it is rendered as markup rather than encoded
        ' text.
        divlegendacollegato.InnerHtml = If(Me.Language.ContainsKey("legendalistacollegata"), Me.Language.Item("legendalistacollegata"), "legendalistacollegata")
        divlegendacollegato.Style.Item("display") = "inline-block"
        cell.Controls.Add(divlegendacollegato)

        row.Cells.Add(cell)

        tbl.Rows.Add(row)

        Window.Controls.Add(tbl)

    End Sub

#End Region

#Region "WindowDatiSpecifiche"

    ''' <summary>
    ''' Builds the specifications popup. If any step throws, the error is only logged and nothing
    ''' more is added after that point.
    ''' </summary>
    Private Sub GeneraWindowDatiSpecifiche()

        Try

            ' The window goes into container3 when azione2 is non-blank, and into container2
            ' otherwise.
            Dim Window As New WebWindow.WebWindow(Login, "windowspecifiche", True, If(CStr(Request("azione2") & "").Trim <> "", Request("container3"), Request("container2")))
            Window.Title = Language.Translate("specifiche", "")
            Window.Width = 800
            Window.Height = 300

            'Tabella con i dati necessari x lo scorrimento dei dati
            If ListaFunzioni.ContainsKey("DEV_GESTISCIFORMULASPECIFICA") AndAlso Boolean.Parse(ListaFunzioni.Item("DEV_GESTISCIFORMULASPECIFICA")) = True Then
                ' With DEV_GESTISCIFORMULASPECIFICA set to true, the height is 360 instead of 300.
                ' A value that is not True or False makes Boolean.Parse throw, so the window is
                ' not added.
                Window.Height += 60
            End If
            ' The table is filled before the window is added to Controls, and before the keyboard
            ' managers are added.
            GeneraWindowDatiSpecifiche_Tabella(Window)

            ' The names here must match the keyboard managers registered below, windowspecifiche
            ' and toolwindowspecifiche.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowspecifiche');DeActivateFunctionKeyList('toolwindowspecifiche');"
            Me.Controls.Add(Window)

            '---------enter-----------
            Dim ActionKeyList As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ActionKeyList.EnterKey = Me.ClientID & "_ButtonConferma"

            Dim ActionKeyList2 As New ControlliGrafici.KeyboardManager(Login, ActionKeyList, "windowspecifiche")
            Me.Controls.Add(ActionKeyList2)

            Dim FunctionKeyListWindowSpecifiche As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowspecifiche")
            Me.Controls.Add(FunctionKeyListWindowSpecifiche)

            'SVILUPPO 3500
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

        End Try

    End Sub

#End Region

#End Region

End Class
