' Lets a user apply promotions to invoice rows and builds the popup window that lists the
' promotions a counterparty can get. ApplicaPromozioneInTransito reads a comma-separated list of
' row keys from the request. For each row that has a chosen detail key, it calls the kernel
' routine, all inside one ODBC transaction, and then redirects to the transit rows area with an ok
' or error code. GeneraWindowInserisciPromozione builds the window and keyboard managers and hands
' the content to GeneraWindowInserisciPromozione_Tabella. That method resolves the counterparty,
' causal and date, then fills a scroll table from the header and data builders. Errors are logged,
' not propagated.
Imports PWKernel.FunzioniFattureVendita

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' All rows share one transaction, so a failing row rolls back the rows already applied: either
    ''' every selected promotion is stored or none is.
    ''' </summary>
    Private Sub ApplicaPromozioneInTransito()
        Dim ConnessioneAzienda As New Odbc.OdbcConnection
        Dim TransazioneAzienda As Odbc.OdbcTransaction = Nothing
        Try
            ' When "chiavirighe" is empty or missing, no database work is done but the ok code is
            ' still used for the redirect.
            Dim ChiaveRighe As String = Trim(Request("chiavirighe") & "")
            If ChiaveRighe <> "" Then
                ConnessioneAzienda.ConnectionString = Login.DBAziendaString
                ConnessioneAzienda.Open()
                TransazioneAzienda = ConnessioneAzienda.BeginTransaction

                Dim ListaRighe As String() = ChiaveRighe.Split(","c)
                ' Each item is implicitly converted to Integer, so an empty or non-numeric item
                ' (for example the middle one in "12,,13") throws and ends in the error redirect.
                For Each ChiaveRiga As Integer In ListaRighe
                    ' The field name is "applicariga" plus the row key, so row 12 reads
                    ' "applicariga12"; a blank value means no promotion was chosen and the row is
                    ' skipped.
                    Dim ApplicaPromozione As String = Trim(Request("applicariga" & ChiaveRiga) & "")
                    If ApplicaPromozione <> "" Then
                        Dim ChiaveElementoDettaglio As Integer = CInt(ApplicaPromozione)
                        ' A False result becomes an exception carrying both keys, so row 12 with
                        ' detail 7 logs "er_ApplicaPromozioneSuRigaInTransito_KR_12_KD_7".
                        If FunzioniFattureVendita.ApplicaPromozioneSuRigaInTransito(ConnessioneAzienda, TransazioneAzienda, ChiaveRiga, ChiaveElementoDettaglio) = False Then
                            Throw New Exception("er_ApplicaPromozioneSuRigaInTransito_KR_" & ChiaveRiga & "_KD_" & ChiaveElementoDettaglio)
                        End If
                    End If
                Next

                TransazioneAzienda.Commit()
                ConnessioneAzienda.Close()
            End If

            ' Reached only when no exception was thrown, meaning after the commit or when there
            ' were no rows.
            VaiAreaTransitoRigheFattura("ok_applicapromozione")
        Catch ex As Exception
            ' The transaction is still Nothing if the failure came before BeginTransaction, for
            ' example while opening the connection, so rollback is skipped in that case.
            If TransazioneAzienda IsNot Nothing Then TransazioneAzienda.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_applicapromozione")
        Finally
            ' Closes the connection on every path that left it open, including after a rollback.
            If ConnessioneAzienda.State <> ConnectionState.Closed Then ConnessioneAzienda.Close()
        End Try
    End Sub

    Private Sub GeneraWindowInserisciPromozione()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowinseriscipromozione", True, Request("container2"))
            Window.Width = 1000
            Window.Height = 400
            If Language.ContainsKey("inseriscipromozione") Then
                Window.Title = Language.Item("inseriscipromozione")
            Else
                Window.Title = "inseriscipromozione"
            End If

            GeneraWindowInserisciPromozione_Tabella(Window)

            ' When the window closes, it deactivates the key lists registered below under the same
            ' two names.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowinseriscipromozione');DeActivateFunctionKeyList('toolwindowinseriscipromozione');"
            Controls.Add(Window)

            Dim ListAction As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Enter key targets the confirm button, whose id is prefixed with this control's
            ' ClientID.
            ListAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim m As New ControlliGrafici.KeyboardManager(Login, ListAction, "windowinseriscipromozione")
            Controls.Add(m)

            Dim mf As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowinseriscipromozione")
            Controls.Add(mf)

            Dim cont4 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            cont4.ID = "Container4"
            Controls.Add(cont4)
            Dim cont5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            cont5.ID = "Container5"
            Controls.Add(cont5)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection, which stays open until the body rows are built, because the data
    ''' builder queries through it.
    ''' </summary>
    Private Sub GeneraWindowInserisciPromozione_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim ConnessioneAzienda As New Odbc.OdbcConnection
        Try
            ConnessioneAzienda.ConnectionString = Login.DBAziendaString
            ConnessioneAzienda.Open()

            Dim CodiceIntestatario As String = ""
            Dim Causale As String = ""
            Dim DataFattura As Integer = 0
            ' Only these two actions set the counterparty; any other value leaves it empty, so the
            ' lookup below fails and the error is only logged.
            Select Case Trim(Request("azione") & "")
                Case "inseriscipromozione"
                    Dim Testata As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ConnessioneAzienda, CInt(Request("chiavefattura")))
                    ' A key of zero or less is treated as invoice not found.
                    If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

                    ' For an existing invoice, the original holder is used, not any later one.
                    CodiceIntestatario = Testata.IntestatarioOriginale
                    Causale = Testata.Causale
                    DataFattura = Testata.DataFattura
                Case "inseriscipromozioneintransito"
                    CodiceIntestatario = Request("intestatario")
                    Causale = Request("causale")
                    ' For in-transit rows there is no invoice yet, so today's date is packed as a
                    ' yyyyMMdd integer to match the type of DataFattura.
                    DataFattura = Integer.Parse(DateTime.Today.ToString("yyyyMMdd"))
            End Select

            Dim Controparte As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(ConnessioneAzienda, CodiceIntestatario, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.nessuno, False, False, False, False, False)
            ' An empty Codice means the counterparty lookup found nothing.
            If Controparte.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceIntestatario)

            GeneraWindowInserisciPromozione_Tabella_Intestazione(Window, Controparte)

            Dim ScrollTable As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "containerinseriscipromozione", 300, True, 900, True, True)
            Window.Controls.Add(ScrollTable)
            ScrollTable.Header = GeneraWindowInserisciPromozione_Tabella_Header()
            ScrollTable.Body = GeneraWindowInserisciPromozione_Tabella_Dati(ConnessioneAzienda, Controparte, Causale, DataFattura)
            ' The connection is closed only after the body is built; on failure, the Finally block
            ' closes it instead.
            ConnessioneAzienda.Close()
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
        Finally
            If ConnessioneAzienda.State <> Data.ConnectionState.Closed Then ConnessioneAzienda.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one header row of six columns whose widths add up to 100 percent (25+10+10+25+25+5),
    ''' each labelled from Language with the key itself as fallback.
    ''' </summary>
    Private Function GeneraWindowInserisciPromozione_Tabella_Header() As Web.UI.WebControls.Table
        Try
            Dim Cella As Web.UI.WebControls.TableHeaderCell
            Dim Testo As New Web.UI.WebControls.Label
            Dim CellaBody As New Web.UI.WebControls.TableCell

            Dim Tabella As New Web.UI.WebControls.Table
            Tabella.CssClass = "HeaderTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Dim Riga As New Web.UI.WebControls.TableRow
            Riga.CssClass = "HeaderRow"

            Cella = New Web.UI.WebControls.TableHeaderCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(25)
            Cella.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
            If Language.ContainsKey("prodotto") Then
                Cella.Text = Language.Item("prodotto")
            Else
                Cella.Text = "prodotto"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableHeaderCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(10)
            Cella.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
            If Language.ContainsKey("qtamin") Then
                Cella.Text = Language.Item("qtamin")
            Else
                Cella.Text = "qtamin"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableHeaderCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(10)
            Cella.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
            If Language.ContainsKey("quantita") Then
                Cella.Text = Language.Item("quantita")
            Else
                Cella.Text = "quantita"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableHeaderCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(25)
            Cella.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
            If Language.ContainsKey("sconti") Then
                Cella.Text = Language.Item("sconti")
            Else
                Cella.Text = "sconti"
            End If
            Riga.Cells.Add(Cella)

            Cella = New Web.UI.WebControls.TableHeaderCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(25)
            Cella.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
            If Language.ContainsKey("omaggi") Then
                Cella.Text = Language.Item("omaggi")
            Else
                Cella.Text = "omaggi"
            End If
            Riga.Cells.Add(Cella)

            ' The last narrow column has no label.
            Cella = New Web.UI.WebControls.TableHeaderCell
            Cella.Width = Web.UI.WebControls.Unit.Percentage(5)
            Cella.VerticalAlign = Web.UI.WebControls.VerticalAlign.Middle
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returns Nothing on error, so the caller receives no header table.
            Return Nothing
        End Try

    End Function

End Class
