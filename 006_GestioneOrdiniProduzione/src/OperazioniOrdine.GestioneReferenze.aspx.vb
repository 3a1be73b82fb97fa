' Builds the header and components windows of the order operations control, and inserts, changes
' or deletes references attached to sales order rows or to production orders. Each data method
' reads its inputs from Request and picks the FunzioniOrdiniVendita or FunzioniOrdiniProduzione
' routine from "tiporeferenza". That routine runs inside one ODBC transaction, which is committed
' on success and rolled back on any exception. The method then calls VaiSchedaOrdine with an ok_
' or er_ message key. Exceptions are logged with Utility.LogRecord and never rethrown. Labels come
' from the Language dictionary, and the key itself is used when no translation exists.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' creo i campi della intestazione della finestra delle referenze
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowOperazioniReferenze_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' The header is a 60 pixel icon cell, whose class joins "IconDiv" with Login.Icona,
        ' followed by a BlueCell holding the translated label.
        Try
            Dim Tabella As New System.Web.UI.WebControls.Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As New TableRow

            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim DivIcon As New HtmlControls.HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(DivIcon)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.CssClass = "BlueCell"

            ' Without a translation the cell shows the raw key "intestazionereferenze" rather than
            ' failing.
            If Language.ContainsKey("intestazionereferenze") Then
                Cella.Text = Language.Item("intestazionereferenze")
            Else
                Cella.Text = "intestazionereferenze"
            End If
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            ' The error is logged and swallowed, so the window is still built, just without this
            ' header table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' controlla dati caricati in finestra references 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ControllaDatiReferenza() As String
        Try
            ' Concatenating with "" turns a missing field into an empty string before Trim, so
            ' both an absent code and one of only spaces return "at_coderefprod"; the empty string
            ' means the data is valid.
            If (Request("coderefprod") & "").Trim = "" Then Return "at_coderefprod"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers can only tell this apart from success because it is not empty.
            Return "er_ControllaDatiReferenza"
        End Try
    End Function


    ''' <summary>
    ''' inserisce referenza per ordine produzione o vendita
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InserisciReferenza()
        Dim Connessione As New OdbcConnection
        ' The second connection is used only to read the sales order row, so that read is not
        ' enlisted in Transazione.
        Dim ConnessioneAppoggio As New OdbcConnection
        ' Starts as Nothing so the Catch rolls back only when BeginTransaction was actually
        ' reached; if Open fails there is nothing to undo.
        Dim Transazione As OdbcTransaction = Nothing
        Try

            ConnessioneAppoggio.ConnectionString = Login.DBAziendaString
            ConnessioneAppoggio.Open()

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            ' The match ignores case and surrounding spaces; any other value, including a missing
            ' one, throws and ends in the error path with no write.
            Select Case (Request("tiporeferenza") & "").Trim.ToLower
                Case "ordinevendita"
                    Dim RigaOrdine As PWKernel.FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(ConnessioneAppoggio, Request("chiaverigaordinevendita"), False, FunzioniCommenti.ModalitaRestituzioneNota.Testo)
                    ' A key of zero or less is taken as row not found, and the message carries the
                    ' key that was requested.
                    If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & Request("chiaverigaordinevendita"))
                    ' The order key and the row key both come from the row that was read, not from
                    ' the request, so the reference stays tied to the row that really exists.
                    If Not FunzioniOrdiniVendita.InserisciReferenzaRiga(Connessione, Transazione, RigaOrdine.ChiaveOrdine, RigaOrdine.Chiave, Request("coderefprod"), Request("descrefprod"), Request("etichette"),
                                                                        Request("descrizioneaggiuntiva")) Then Throw New Exception("er_InserisciReferenzaRiga_OrdineVendita_" & RigaOrdine.Chiave)

                Case "ordineproduzione"
                    ' A production order reference is attached directly to Request("chiaveordine")
                    ' with no prior read, so that key is passed as it arrives.
                    If Not FunzioniOrdiniProduzione.InserisciReferenzaRiga(Connessione, Transazione, Request("chiaveordine"), Request("coderefprod"), Request("descrefprod"), Request("etichette"), Request("descrizioneaggiuntiva")) Then Throw New Exception("er_InserisciReferenzaRiga_OrdineProduzione_" & Request("chiaveordine"))
                Case Else
                    Throw New Exception("er_tiporeferenza_nonvalida")
            End Select

            ' Commit comes before the redirect, so "ok_inseriscireferenza" is shown only once the
            ' insert is durable.
            Transazione.Commit()
            Connessione.Close()
            ConnessioneAppoggio.Close()
            VaiSchedaOrdine("ok_inseriscireferenza")
        Catch ex As Exception
            ' Rollback covers a false return from the insert routines as well, because they are
            ' turned into exceptions above.
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_inseriscireferenza")
        Finally
            ' Closes whichever connection the error path left open, since the explicit Close calls
            ' are skipped when an exception occurs.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If ConnessioneAppoggio.State <> ConnectionState.Closed Then ConnessioneAppoggio.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Modifica referenza 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ModificaReferenza()
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction


            ' The reference is identified only by chiavereferenza; the order row or order it
            ' belongs to is not reread or checked here.
            Select Case (Request("tiporeferenza") & "").Trim.ToLower
                Case "ordinevendita"
                    If Not FunzioniOrdiniVendita.ModificaReferenzaRiga(Connessione, Transazione, Request("chiavereferenza"), Request("coderefprod"), Request("descrefprod"), Request("etichette"),
                                                                          Request("descrizioneaggiuntiva")) Then Throw New Exception("er_ModificaReferenzaRiga_OrdineVendita_" & Request("chiavereferenza"))
                Case "ordineproduzione"
                    If Not FunzioniOrdiniProduzione.ModificaReferenzaRiga(Connessione, Transazione, Request("chiavereferenza"), Request("coderefprod"), Request("descrefprod"), Request("etichette"), Request("descrizioneaggiuntiva")) Then Throw New Exception("er_ModificaReferenzaRiga_OrdineProduzione_" & Request("chiavereferenza"))
                Case Else
                    Throw New Exception("er_tiporeferenza_nonvalida")
            End Select

            Transazione.Commit()
            Connessione.Close()
            VaiSchedaOrdine("ok_modificareferenza")

        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' The user is sent back to the order page with the error key, whether the failure came
            ' from opening the database, an unknown type or the update routine.
            VaiSchedaOrdine("er_modificareferenza")
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Elimina referenza
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EliminaReferenza()
        Dim Connessione As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction

            Select Case (Request("tiporeferenza") & "").Trim.ToLower
                Case "ordinevendita"
                    ' Deletion is keyed by chiavereferenza alone, and a false result is turned
                    ' into an exception so the transaction is rolled back.
                    If Not FunzioniOrdiniVendita.EliminaReferenzaRiga(Connessione, Transazione, Request("chiavereferenza")) Then Throw New Exception("er_EliminaReferenzaRiga_OrdineVendita_" & Request("chiavereferenza"))
                Case "ordineproduzione"
                    If Not FunzioniOrdiniProduzione.EliminaReferenzaRiga(Connessione, Transazione, Request("chiavereferenza")) Then Throw New Exception("er_EliminaReferenzaRiga_OrdineProduzione_" & Request("chiavereferenza"))
                Case Else
                    Throw New Exception("er_tiporeferenza_nonvalida")
            End Select

            Transazione.Commit()
            Connessione.Close()
            VaiSchedaOrdine("ok_eliminareferenza")
        Catch ex As Exception
            If Not Transazione Is Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminareferenza")
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

#Region "Window componenti"

    ''' <summary>
    ''' costruisce la windows con la distinta componenti del catalogo x dettaglio materiali
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GeneraWindowComponenti()
        Try
            ' The window is registered as "windowcomponenti" and placed in the container named by
            ' Request("container2").
            Dim Window As New WebWindow.WebWindow(Login, "windowcomponenti", True, Request("container2"))

            If Language.ContainsKey("componenti") Then
                Window.Title = Language.Item("componenti")
            Else
                Window.Title = "componenti"
            End If
            Window.Width = 900
            Window.Height = 250

            ' The table content is filled before the window is added to the control tree.
            GeneraWindowComponenti_Tabella(Window)
            Me.Controls.Add(Window)

            Dim ButtonEnter As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Enter fires the element whose id is the control's ClientID followed by
            ' "_ButtonConferma", so that id must stay in step with the confirm button.
            ButtonEnter.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyBoardManagerEnter As New ControlliGrafici.KeyboardManager(Login, ButtonEnter, "windowcomponenti")
            Me.Controls.Add(KeyBoardManagerEnter)

            ' A second manager with an empty function list is bound to "toolwindowcomponenti",
            ' separate from the Enter manager above.
            Dim KeyBoardManagerEsc As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction(), "toolwindowcomponenti")
            Me.Controls.Add(KeyBoardManagerEsc)

            'container necessario per generazione pdf
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim container5 As New HtmlControls.HtmlGenericControl("DIV")
            container5.ID = "Container5"
            Me.Controls.Add(container5)

        Catch ex As Exception
            ' The error is only logged; any controls added before the failure remain on the page.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
