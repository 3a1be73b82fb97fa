' Builds the production-load report as PDF or XLSX from request parameters, and builds a
' quantity-distribution window with its keyboard handling. Both report methods follow the same
' path: work out a reference date and a plant list, ask ReportProgrammaSettimanale for the file,
' then add a SCRIPT element that opens fileviewer.aspx on the returned name. Any exception is
' logged with the current user and swallowed, so the page renders without the popup script.
Imports System.Web.UI.WebControls

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    Private Sub GeneraReportCaricoProduzione()
        Try

            ' Precedence is week, then day, then now: cercasettimana=12 gives the first day of
            ' week 12 of the current year, whatever year the user meant; otherwise a valid
            ' cercagiorno is read as yyyyMMdd.
            Dim data As Date = Nothing
            If (Request("cercasettimana") & "").Trim <> "" Then
                data = Utility.GetFirstDayOfWeek(Date.Now.Year, Integer.Parse(Request("cercasettimana") & ""))
            Else
                If Utility.IsDate(Request("cercagiorno") & "") Then
                    data = Date.ParseExact(Integer.Parse(Request("cercagiorno")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                Else
                    data = Date.Now
                End If
            End If

            ' No plant filter leaves an empty list; "A,B" gives two entries, and Split keeps
            ' surrounding spaces, so "A, B" yields " B".
            Dim impianti As New List(Of String)
            If (Request("cercaimpianto") & "").Trim <> "" Then
                impianti = Request("cercaimpianto").Split(",").ToList
            End If

            Dim report As New ReportProgrammaSettimanale(Login, Language, ListaParametri)
            Dim errore As String = report.GeneraReportPDF(data, impianti)
            ' An empty or blank result counts as failure; the exception lands in the Catch, so
            ' nothing is opened.
            If errore.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            Dim container As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The returned string is the file name passed to the viewer, concatenated unescaped
            ' into both the URL and the script.
            container.InnerHtml = "window.open('fileviewer.aspx?file=" & errore & "&mime=pdf');"
            Me.Controls.Add(container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors GeneraReportCaricoProduzione step for step; only the report call and the mime type
    ''' differ, so changes to date or plant parsing must be made in both.
    ''' </summary>
    Private Sub GeneraReportCaricoProduzioneXLS()
        Try

            Dim data As Date = Nothing
            If (Request("cercasettimana") & "").Trim <> "" Then
                data = Utility.GetFirstDayOfWeek(Date.Now.Year, Integer.Parse(Request("cercasettimana") & ""))
            Else
                If Utility.IsDate(Request("cercagiorno") & "") Then
                    data = Date.ParseExact(Integer.Parse(Request("cercagiorno")), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
                Else
                    data = Date.Now
                End If
            End If

            Dim impianti As New List(Of String)
            If (Request("cercaimpianto") & "").Trim <> "" Then
                impianti = Request("cercaimpianto").Split(",").ToList
            End If

            Dim report As New ReportProgrammaSettimanale(Login, Language, ListaParametri)
            Dim errore As String = report.GeneraReportXLS(data, impianti)
            If errore.Trim = "" Then Throw New Exception("er_GeneraReportPDF")

            Dim container As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
            ' The viewer receives mime=xlsx here instead of pdf.
            container.InnerHtml = "window.open('fileviewer.aspx?file=" & errore & "&mime=xlsx');"
            Me.Controls.Add(container)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub GeneraWindowDistribuisciQuantitaProd()
        Try
            Dim windowDistribuisciQuantProd As New WebWindow.WebWindow(Login, "windowdistribuisciquantitaprod", True, Request("container2"))
            If Language.ContainsKey("distribuisciquantitaprod") Then windowDistribuisciQuantProd.Title = Language("distribuisciquantitaprod") Else windowDistribuisciQuantProd.Title = "distribuisciquantitaprod"
            windowDistribuisciQuantProd.Width = 800
            windowDistribuisciQuantProd.Height = 260
            GeneraWindowDistribuisciQuantitaProd_Tabella(windowDistribuisciQuantProd)
            ' The ids deactivated on close must stay equal to the ids given to the two
            ' KeyboardManager instances below, or their key bindings stay active after the window
            ' closes.
            windowDistribuisciQuantProd.OnCloseWindow &= "DeActivateActionKeyList('windowdistribuisciquantitaprod');DeActivateFunctionKeyList('toolwindowdistribuisciquantitaprod');"
            Me.Controls.Add(windowDistribuisciQuantProd)

            Dim actionwindowdistribuisciquantitaprod As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter is bound to the element whose client id is this control's ClientID followed by
            ' _ButtonConferma.
            actionwindowdistribuisciquantitaprod.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ActiveActionKeyListWindowDistribuisciQuantitaProd As New ControlliGrafici.KeyboardManager(Login, actionwindowdistribuisciquantitaprod, "windowdistribuisciquantitaprod")
            Me.Controls.Add(ActiveActionKeyListWindowDistribuisciQuantitaProd)

            ' An empty function-key list is registered only so the id exists for the close handler
            ' to deactivate.
            Dim toolwindowdistribuisciquantitaprod As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowdistribuisciquantitaprod")
            Me.Controls.Add(toolwindowdistribuisciquantitaprod)

            ' Container4 and Container5 are empty DIVs added after the window, each with a fixed
            ' server ID.
            Dim ca As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ca.ID = "Container4"
            Me.Controls.Add(ca)

            ca = New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            ca.ID = "Container5"
            Me.Controls.Add(ca)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
