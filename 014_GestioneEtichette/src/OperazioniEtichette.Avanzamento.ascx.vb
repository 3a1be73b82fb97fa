' Builds the parts of a progress window: a header table with an icon and localized caption, a
' progress bar drawn from a job's "done-total" string, and a confirm dialog shown when the job is
' done. The header goes into a WebWindow and the bar into a table cell, both supplied by the
' caller. The completion dialog is added to the control itself. Texts are looked up in Language,
' and the key itself is used when a translation is absent. Each method logs exceptions with the
' current user through Utility.LogRecord instead of rethrowing them.
Imports TelnoVan.TelnoVan
Imports System.Web.UI
Imports WebWindow
Imports System.Web.UI.WebControls
Imports System.Data.Odbc
Imports System.Web.UI.HtmlControls
Imports PWKernel.FunzioniPegasoWeb
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports OnBarcode.Barcode
Imports System.Drawing.Printing
Imports System.Web.HttpContext
Imports System.Drawing.Text
Imports Siberix.ReportWriter
Imports System.Data.Common
Imports PWKernel.AlberaturaFile
Imports PWReport
Imports PWKernel.FunzioniDocumentali
Imports System.ComponentModel.TypeConverter
Imports GestioneOrdiniProduzione
Imports OnBarcode.Barcode.BarcodeScanner
Imports OnBarcode.Barcode.BarcodeScanner.Enums
Imports PopUpRicerca
Imports System.Math
Imports System.Drawing.Drawing2D.LinearGradientBrush
Imports System.Web.UI.MasterPage
Imports ControlliGrafici.CalendarEx
Imports System.Linq
Imports FileUpload.FileUpload
Imports PWReport.ReportC
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports PWKernel.FunzioniFile

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Appends a two-row table to Window. The first row has a 60px icon cell and an explanatory
    ''' text cell. The second row is a header spanning both columns.
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim T As Table = New System.Web.UI.WebControls.Table
            T.CssClass = "WhiteTable"
            T.Width = Unit.Percentage(100)
            T.CellPadding = 3
            T.CellSpacing = 0

            Dim R As TableRow
            Dim Cella As TableCell

            R = New TableRow
            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim images As HtmlGenericControl = New HtmlGenericControl("DIV")
            images.Attributes.Add("class", "IconDiv Report")
            Cella.Controls.Add(images)
            R.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            ' When the key is missing from Language, the raw key is shown so the cell is never
            ' empty.
            If Language.ContainsKey("spiegazioneimport") Then
                Cella.Text = Language("spiegazioneimport")
            Else
                Cella.Text = "spiegazioneimport"
            End If
            R.Cells.Add(Cella)
            T.Rows.Add(R)

            R = New TableRow
            R.CssClass = "HeaderRow"
            Dim HCella As TableHeaderCell
            HCella = New TableHeaderCell
            HCella.ColumnSpan = 2
            If Language.ContainsKey("percavanzamento") Then
                HCella.Text = Language("percavanzamento")
            Else
                HCella.Text = "percavanzamento"
            End If
            R.Cells.Add(HCella)
            T.Rows.Add(R)

            Window.Controls.Add(T)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a 500px bar inside CellPrincipale, filled in proportion to Job.Avanzamento read as
    ''' "done-total".
    ''' </summary>
    Private Sub GeneraWindowAvanzamento_Tabella_Avanzamento(ByRef CellPrincipale As TableCell, ByVal Job As jobMonitor)
        Try
            Dim Percentuale As Double = 0
            ' Concatenating with "" turns Nothing into an empty string. At least one dash is
            ' required, and only the first two parts are read. A non-numeric part makes CType
            ' throw, and the catch then logs it without adding any bar.
            If (Job.Avanzamento & "").Trim().Split("-").Count > 1 Then
                Dim AvanzamentoInt As Integer = CType((Job.Avanzamento & "").Trim().Split("-")(0), Integer)
                Dim ValoreIntero As Integer = CType((Job.Avanzamento & "").Trim().Split("-")(1), Integer)
                ' A zero or negative value leaves Percentuale at 0, which also avoids dividing by
                ' zero. For example, "30-120" gives 3000 / 120 = 25.
                If AvanzamentoInt > 0 AndAlso ValoreIntero > 0 Then
                    Percentuale = (AvanzamentoInt * 100) / ValoreIntero
                End If
            End If

            Dim T As Table = New System.Web.UI.WebControls.Table
            T.Width = Unit.Percentage(100)
            T.CellPadding = 2
            T.CellSpacing = 2
            Dim R As New TableRow
            Dim Cella As New TableCell
            Cella.HorizontalAlign = HorizontalAlign.Center
            Dim DivEsterno As New HtmlGenericControl("DIV")
            DivEsterno.Attributes.Add("class", "DivAvanzamentoEsterno")
            DivEsterno.Attributes.Add("style", "width:500px")
            Dim DivInterno As New HtmlGenericControl("DIV")
            DivInterno.Attributes.Add("class", "DivAvanzamentoInterno")
            ' A zero percentage shows the INIZIALIZZAZIONE label instead of "0%". This includes
            ' unparsed or missing totals.
            If Percentuale = 0 Then
                DivInterno.InnerHtml = "INIZIALIZZAZIONE"
            Else
                DivInterno.InnerHtml = Integer.Parse(System.Math.Round(Percentuale, 0)) & "%"
            End If
            ' Each percent is 5px, so 100% fills the 500px outer div. For example, 25% becomes
            ' 125px.
            DivInterno.Attributes.Add("style", "width:" & (Integer.Parse(System.Math.Round(Percentuale, 0)) * 5) & "px")
            DivEsterno.Controls.Add(DivInterno)
            Cella.Controls.Add(DivEsterno)
            R.Cells.Add(Cella)
            T.Rows.Add(R)
            CellPrincipale.Controls.Add(T)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a confirm window whose OK action reloads page 6 into container1. When
    ''' tm_config_xstampa has rows, the action also loads page 2 with azione generawindowsospese
    ''' into container2.
    ''' </summary>
    Private Sub GeneraWindowAvanzamentoCompletato(ByVal NotaEsitoJob As String)
        Dim Connessione As OdbcConnection = New OdbcConnection()
        Dim Transazione As OdbcTransaction = Nothing

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()


            Dim WindowBox As ConfirmWindow = New WebWindow.ConfirmWindow(Login, "windowstampacompletata")
            WindowBox.Width = 300
            WindowBox.Height = 100
            If Language.ContainsKey("importcompleto") Then
                WindowBox.Title = Language("importcompleto")
            Else
                WindowBox.Title = "importcompleto"
            End If
            If Language.ContainsKey("importcompleto") Then
                WindowBox.Message = Language("importcompleto")
            Else
                WindowBox.Message = "importcompleto"
            End If
            Dim ActionOnOk As String = ""
            ' Request values are escaped with JavaScriptStringEncode because they are placed
            ' inside single-quoted JavaScript string literals.
            ActionOnOk = "AjaxExecute('app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            ActionOnOk &= "&page=6"
            ActionOnOk &= "&azione="
            ActionOnOk &= "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

            Dim SqlCommand As String = "SELECT COUNT(*) FROM tm_config_xstampa"
            Dim Comando As OdbcCommand = New OdbcCommand(SqlCommand, Connessione)
            ' The second AjaxExecute call is chained only when the configuration table is not
            ' empty. Otherwise OK just reloads page 6.
            If Comando.ExecuteScalar() > 0 Then
                ActionOnOk &= "AjaxExecute('app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
                ActionOnOk &= "&page=2"
                ActionOnOk &= "&azione=generawindowsospese"
                GeneraUrl(ActionOnOk, True, True, False, True)
                ActionOnOk &= "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
            End If

            WindowBox.ActionOnOk = ActionOnOk

            Me.Controls.Add(WindowBox)


            Connessione.Close()
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Closes the connection on every path, including after an exception, whenever its
            ' state is not Closed.
            If Connessione.State <> 0 Then Connessione.Close()
        End Try
    End Sub

End Class
