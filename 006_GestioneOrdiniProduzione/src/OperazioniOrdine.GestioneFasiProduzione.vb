' Handles the production phases of an order in this user control: editing, adding, deleting,
' closing ("salda") and reopening a single phase, closing several phases at once, deleting a time
' recording, and opening the weekly load window. Each action reads its inputs from Request, calls
' FunzioniOrdiniProduzione, and ends with VaiSchedaOrdine carrying a message key prefixed ok_ or
' er_. Each Controlla* function returns "" when the input passes, or an at_ or er_ key. The
' question windows post the same app, page and azione back with confermato=true into container2.
' Every method logs any exception through Utility.LogRecord with Login.Utente.
Imports System.Data.Odbc
Imports System.Web.HttpUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniOrdiniProduzione
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniAnagrafiche

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region " Modifica fase produzione "
    ''' <summary>
    ''' Opens two connections on the same database string, but only the first one carries the
    ''' transaction. The second connection is passed as the first argument to
    ''' ModificaFaseDiProduzione. The stored phase is read only so that its planned start and end
    ''' dates go back unchanged. If the library call returns False, that becomes an exception, which
    ''' leads to a rollback and the er_modificafase redirect.
    ''' </summary>
    Private Sub ModificaFase()
        Dim Connection As New OdbcConnection
        Dim Transaction As OdbcTransaction = Nothing
        Dim Connection2 As New OdbcConnection

        Try
            Connection.ConnectionString = Login.DBAziendaString
            Connection.Open()
            Transaction = Connection.BeginTransaction

            Connection2.ConnectionString = Login.DBAziendaString
            Connection2.Open()

            ' The phase is read inside the transaction. A key of zero or less counts as not found.
            ' The exception text only reaches the log, while the user sees er_modificafase.
            Dim Fase As FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connection, Transaction, Request("chiavefase"))
            If Fase.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione")

            Dim OperazioneEsterna As Boolean = False
            ' Appending "" turns a missing parameter (Nothing) into "", so Trim cannot fail. An
            ' empty value keeps False. A non-empty value that is not a Boolean literal makes
            ' Boolean.Parse throw, which leads to the catch path.
            If (Request("operazioneesterna") & "").Trim <> "" Then OperazioneEsterna = Boolean.Parse(Request("operazioneesterna"))

            Dim SoggettaRilevazione As Boolean = False
            If (Request("soggettarilevazione") & "").Trim <> "" Then SoggettaRilevazione = Boolean.Parse(Request("soggettarilevazione"))

            Dim Quantita As Decimal = 0
            ' Commas become dots before parsing with FormatoDecimali, so an input of "12,5" is
            ' parsed from "12.5". An empty field leaves the quantity at 0.
            If (Request("quantita") & "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

            ' A phase with no sequence given is saved with sequence 10.
            Dim Sequenza As Integer = 10
            If (Request("sequenza") & "").Trim <> "" Then Sequenza = Integer.Parse(Request("sequenza"))

            Dim DataInizio As Integer = 0
            ' Dates travel as integers. A value that fails Utility.IsDate is not rejected: it is
            ' sent to the library as 0.
            If Utility.IsDate(Request("datainizio")) Then DataInizio = CInt(Request("datainizio"))

            Dim DataFine As Integer = 0
            If Utility.IsDate(Request("datafine")) Then DataFine = CInt(Request("datafine"))


            If Not FunzioniOrdiniProduzione.ModificaFaseDiProduzione(Connection2, Connection, Transaction, Request("chiavefase"), Request("magazzinoprelievo"), _
                                                                     Request("magazzinoversamento"), SoggettaRilevazione, OperazioneEsterna, _
                                                                     Request("impiantoprevisto") & "", Fase.DataInizioPrevista, Fase.DataFinePrevista, Quantita, _
                                                                     Sequenza, DataInizio, DataFine, False, (Request("istruzioni") & "").Trim) Then Throw New Exception("er_ModificaFaseDiProduzione")

            ' Commit comes before the connections are closed. The Finally block only closes
            ' connections that are still open, so closing them here does no harm.
            Transaction.Commit()
            Connection.Close()
            Connection2.Close()

            ' The success redirect runs only after the commit, so "ok_modificafase" is shown only
            ' once the change is stored.
            VaiSchedaOrdine("ok_modificafase")

        Catch ex As Exception
            ' Transaction is still Nothing when the failure happened before BeginTransaction, for
            ' example when Open fails. In that case there is nothing to roll back.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_modificafase")
        Finally
            ' Runs on both paths, so neither connection stays open after an exception.
            If Connection.State <> ConnectionState.Closed Then Connection.Close()
            If Connection2.State <> ConnectionState.Closed Then Connection2.Close()
        End Try
    End Sub
#End Region

#Region " Aggiungi fase produzione "
    ''' <summary>
    ''' Checks the fields in a fixed order: phase code, then quantity, then start date, then end
    ''' date, then the date range. It returns the key for the first failing rule. OrElse keeps an
    ''' empty quantity from ever reaching Decimal.Parse. Example: datainizio 20 and datafine 10 give
    ''' 20 &gt; 10, so the result is "at_datainizio". Any parse exception is logged and returns the
    ''' er_ key instead.
    ''' </summary>
    Private Function ControllaDatiAggiungiFaseProduzione() As String
        Try
            If (Request("codicefase") & "").Trim = "" Then Return "at_codicefase"
            If (Request("quantita") & "").Trim = "" OrElse Decimal.Parse(Request("quantita") & "") <= 0 Then Return "at_quantitanonvalida"

            If Not Utility.IsDate(Request("datainizio")) Then Return "at_datainizio"
            If Not Utility.IsDate(Request("datafine")) Then Return "at_datafine"

            If Integer.Parse(Request("datainizio")) > Integer.Parse(Request("datafine")) Then Return "at_datainizio"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiAggiungiFaseProduzione"
        End Try
    End Function

    ''' <summary>
    ''' Everything runs in one transaction. First the order row and the phase master record are
    ''' loaded. Then a phase row is inserted that copies the order's product, unit, line and
    ''' department. Finally SEQUENZA is written onto the new row. A failure at any step rolls back
    ''' the insert as well.
    ''' </summary>
    Private Sub AggiungiFaseProduzione()
        Dim Connection As New OdbcConnection
        Dim Transaction As OdbcTransaction = Nothing

        Try
            Connection.ConnectionString = Login.DBAziendaString
            Connection.Open()
            Transaction = Connection.BeginTransaction

            ' A key of zero or less means the order was not found. The method aborts before
            ' anything is written.
            Dim Ordine As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connection, Transaction, Request("chiaveordine"))
            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

            Dim OperazioneEsterna As Boolean = False
            If (Request("operazioneesterna") & "").Trim <> "" Then OperazioneEsterna = Boolean.Parse(Request("operazioneesterna"))

            Dim SoggettaRilevazione As Boolean = False
            If (Request("soggettarilevazione") & "").Trim <> "" Then SoggettaRilevazione = Boolean.Parse(Request("soggettarilevazione"))

            Dim Quantita As Decimal = 0
            If (Request("quantita") & "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)

            ' The phase code is resolved against the master data. An empty Codice on the returned
            ' object counts as an unknown code.
            Dim AnagraficaFase As AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(Connection, Transaction, Request("codicefase") & "")

            If (AnagraficaFase.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione")

            ' The insert returns the new phase key. The literal "" and 0 arguments fill fields
            ' this form does not set. The start and end dates are passed as the raw request
            ' strings, already checked by ControllaDatiAggiungiFaseProduzione.
            Dim ChiaveFase As Integer = FunzioniOrdiniProduzione.InserisciFaseDiProduzione(Connection, Transaction, Ordine.Chiave, AnagraficaFase.Codice, Ordine.CodiceProdotto, Ordine.UnitaMisura, _
                                            Quantita, "", 0, "", Request("impiantoprevisto") & "", "", 0, 0, OperazioneEsterna, Ordine.LineaProduzione, Ordine.Reparto, _
                                            Request("datainizio"), Request("datafine"), Request("magazzinoprelievo"), Request("magazzinoversamento"), SoggettaRilevazione, _
                                            0, 0, 0, 0, Request("istruzioni"))

            If ChiaveFase <= 0 Then Throw New Exception("er_InserisciFaseDiProduzione")

            ' The sequence is not part of the insert. It is written afterwards, once the new key
            ' is known.
            Dim Sequenza As Integer = 10
            If (Request("sequenza") & "").Trim <> "" Then Sequenza = Integer.Parse(Request("sequenza"))

            ' Limits the update to the new row: a new key of 57 gives the condition "CHIAVE=57".
            Dim Where As New System.Collections.Specialized.StringCollection
            Where.Add("CHIAVE=" & ChiaveFase)

            ' Any result other than exactly 1 throws. The rollback then also removes the phase
            ' inserted just above.
            If Utility.SetFlag(Connection, Transaction, "dt_ordprz_fasi", Sequenza, "SEQUENZA", Where) <> 1 Then Throw New Exception("er_SEQUENZA")

            Transaction.Commit()
            Connection.Close()

            VaiSchedaOrdine("ok_aggiungifase")

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_aggiungifase")
        Finally
            If Connection.State <> ConnectionState.Closed Then Connection.Close()
        End Try
    End Sub
#End Region

#Region " Elimina fase produzione "
    ''' <summary>
    ''' Builds a yes/no window whose Yes action reposts the current app, page, azione, chiavefase
    ''' and chiaveordine with confermato=true to container2. The URL passes through GeneraUrl before
    ''' it is used. If an exception occurs, it is only logged and no window is added.
    ''' </summary>
    Private Sub GeneraWindowEliminaFaseProduzione()
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windoweliminafaseproduzione")

            Window.Width = 300
            Window.Height = 100

            ' When the language table has no entry, the key itself is shown as the title or the
            ' message. The message is appended to, not replaced.
            If Language.ContainsKey("eliminafaseproduzione") Then Window.Title = Language("eliminafaseproduzione") Else Window.Title = "eliminafaseproduzione"
            If Language.ContainsKey("domandaeliminafaseproduzione") Then Window.Message += Language("domandaeliminafaseproduzione") Else Window.Message += "domandaeliminafaseproduzione"

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=" & Request("azione")
            Url &= "&chiavefase=" & Request("chiavefase")
            Url &= "&chiaveordine=" & Request("chiaveordine")
            GeneraUrl(Url, True, True, False)
            Window.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & Request("container2") & "','POST');"

            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' No connection is opened here, because the library call takes only the key. On success the
    ''' redirect carries an empty message key.
    ''' </summary>
    Private Sub EliminaFaseProduzione()
        Try
            Dim Risultato As Boolean = FunzioniOrdiniProduzione.EliminaFaseDiProduzione(Request("chiavefase"), True)
            If Not Risultato Then Throw New Exception("er_EliminaFaseDiProduzione")

            VaiSchedaOrdine("")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminafaseproduzione")
        End Try
    End Sub
#End Region

#Region " Conferma fase produzione "
    ''' <summary>
    ''' Follows the same pattern as the delete window, with different window IDs and language keys.
    ''' The Yes action reposts the same parameters with confermato=true.
    ''' </summary>
    Private Sub GeneraWindowSaldaFaseproduzione()
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windowsaldafaseproduzione")

            Window.Width = 300
            Window.Height = 100

            If Language.ContainsKey("saldafaseproduzione") Then Window.Title = Language("saldafaseproduzione") Else Window.Title = "saldafaseproduzione"
            If Language.ContainsKey("domandasaldafaseproduzione") Then Window.Message += Language("domandasaldafaseproduzione") Else Window.Message += "domandasaldafaseproduzione"

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=" & Request("azione")
            Url &= "&chiavefase=" & Request("chiavefase")
            Url &= "&chiaveordine=" & Request("chiaveordine")
            GeneraUrl(Url, True, True, False)
            Window.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & Request("container2") & "','POST');"

            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "at_quantitaprodotta" when the library refuses to close the phase. Only an exception
    ''' produces the er_ key.
    ''' </summary>
    Private Function ControllaDatiSaldaFaseProduzione() As String
        Try
            Dim Risultato As Boolean = FunzioniOrdiniProduzione.ControllaDatiSaldaFaseProduzione(Request("chiavefase"))
            If Not Risultato Then Return "at_quantitaprodotta"
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiConfermaFineProduzione"
        End Try
    End Function

    ''' <summary>
    ''' Closes one phase by its key. Both a False result and an exception end in the
    ''' er_confermafineproduzione redirect.
    ''' </summary>
    Private Sub SaldaFaseProduzione()
        Try
            Dim Risultato As Boolean = FunzioniOrdiniProduzione.SaldaFaseProduzione(Request("chiavefase"), True)
            If Not Risultato Then Throw New Exception("er_SaldaFaseProduzione")

            VaiSchedaOrdine("ok_confermafineproduzione")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_confermafineproduzione")
        End Try
    End Sub
#End Region

#Region " Riapri fase produzione "
    ''' <summary>
    ''' Confirmation window for reopening a phase. It is built exactly like the delete and close
    ''' windows.
    ''' </summary>
    Private Sub GeneraWindowRiapriFaseProduzione()
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windowriaprifaseproduzione")

            Window.Width = 300
            Window.Height = 100

            If Language.ContainsKey("riaprifaseproduzione") Then Window.Title = Language("riaprifaseproduzione") Else Window.Title = "riaprifaseproduzione"
            If Language.ContainsKey("domandariaprifaseproduzione") Then Window.Message += Language("domandariaprifaseproduzione") Else Window.Message += "domandariaprifaseproduzione"

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=" & Request("azione")
            Url &= "&chiavefase=" & Request("chiavefase")
            Url &= "&chiaveordine=" & Request("chiaveordine")
            GeneraUrl(Url, True, True, False)
            Window.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & Request("container2") & "','POST');"

            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' The normal path returns "", so reopening is never blocked by a check here.
    ''' </summary>
    Private Function ControllaDatiRiapriFaseProduzione() As String
        Try
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiConfermaFineProduzione"
        End Try
    End Function

    ''' <summary>
    ''' Reopens the phase given by chiavefase. The message keys passed to VaiSchedaOrdine use the
    ''' wording for orders (riapriordineproduzione).
    ''' </summary>
    Private Sub RiapriFaseProduzione()
        Try
            Dim Risultato As Boolean = FunzioniOrdiniProduzione.RiapriFaseProduzione(Request("chiavefase"))
            If Not Risultato Then Throw New Exception("er_RiapriFaseProduzione")

            VaiSchedaOrdine("ok_riapriordineproduzione")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_riapriordineproduzione")
        End Try
    End Sub
#End Region

#Region "Saldo massivo fasi produzione"
    ''' <summary>
    ''' Opens a connection that is used only while the table is built, for the phase descriptions.
    ''' Then it registers two keyboard managers on this window: one bound to the window ID, and one
    ''' to "tool" plus that ID. The Enter key targets this control's ClientID followed by
    ''' _ButtonConferma, which matches the ID given to the footer button.
    ''' </summary>
    Private Sub GeneraWindowSaldaFasiMassivo()
        Dim Connection As New OdbcConnection

        Try
            Connection.ConnectionString = Login.DBAziendaString
            Connection.Open()

            '-- Finestra
            Dim Window As New WebWindow.WebWindow(Login, "windowsaldamassivo", True, Request("container2"))
            Window.Width = 1200
            Window.Height = 450
            Window.Title = Language.Translate("saldafasimassivo", "")

            '-- Tabella
            GeneraWindowSaldaFasiMassivo_Tabella(Window, Connection)

            ' Closing the window switches off both keyboard lists that are registered below under
            ' the same two IDs.
            Window.OnCloseWindow = String.Format("DeActivateActionKeyList('{0}');DeActivateFunctionKeyList('tool{1}');", Window.ID, Window.ID)
            Me.Controls.Add(Window)

            '-- Gestore tastiera
            Dim ListaEnter As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ListaEnter.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyManager As New ControlliGrafici.KeyboardManager(Login, ListaEnter, Window.ID)
            Me.Controls.Add(KeyManager)

            Dim ToolKeyManager As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction(), "tool" & Window.ID)
            Me.Controls.Add(ToolKeyManager)

            ' Container4 and Container5 are empty DIVs with fixed IDs, added after the window.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

            Connection.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connection.State <> ConnectionState.Closed Then Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The first header cell is left blank, because the first body column holds the checkbox. The
    ''' body gets one row per phase of the order in chiaveordine, and a non-numeric key makes CInt
    ''' throw into the caller's catch. Every checkbox carries a kfase attribute holding the phase
    ''' key, and the footer's script gathers these attributes. Each description costs one
    ''' GetCodeValue query. The cell text is HTML-encoded, and quantities use the N2 format, so 12.5
    ''' is shown with two decimals.
    ''' </summary>
    Private Sub GeneraWindowSaldaFasiMassivo_Tabella(ByRef Window As WebWindow.WebWindow, ByRef Connection As OdbcConnection)
        GeneraWindowSaldaFasiMassivo_Tabella_Intestazione(Window)
        Dim Scroll As New ControlliGrafici.ScrollTable(Login, Me.ClientID, "scrollsaldamassivo", 300, True, Window.Width, True, True)
        Window.Controls.Add(Scroll)
        Dim Titoli() As String = {"", "sequenza", "fase", "quantita", "quantitaprodotta"}
        Dim Header As New WebControls.Table, Body As New WebControls.Table, Row As New WebControls.TableRow
        Header.CssClass = "CoolGridSmall" : Body.CssClass = "CoolGridSmall"
        For Each Titolo As String In Titoli
            Row.Cells.Add(New WebControls.TableCell With {.CssClass = "BoldBlueCell", .Text = If(Titolo = "", "", Language.Translate(Titolo, ""))})
        Next
        Header.Rows.Add(Row)
        For Each Fase As FasediProduzione In FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(Connection, CInt(Request("chiaveordine")))
            Row = New WebControls.TableRow
            Dim Cell As New WebControls.TableCell With {.CssClass = "CellaBordataInferiore"}
            Dim Check As New HtmlControls.HtmlInputCheckBox
            Check.Attributes.Add("kfase", Fase.Chiave)
            Cell.Controls.Add(Check)
            Row.Cells.Add(Cell)
            For Each Testo As String In {Fase.Sequenza.ToString(), Fase.CodiceFase & " - " & Utility.GetCodeValue(Connection, "an_prz_fasi", Fase.CodiceFase, "CODICE", "DESCRIZIONE") & "", Fase.Quantita.ToString("N2"), Fase.QuantitaProdotta.ToString("N2")}
                Row.Cells.Add(New WebControls.TableCell With {.CssClass = "CellaBordataInferiore", .Text = HttpUtility.HtmlEncode(Testo)})
            Next
            Body.Rows.Add(Row)
        Next
        Scroll.Header = Header
        Scroll.Body = Body
        Scroll.Footer = GeneraWindowSaldaFasiMassivo_Tabella_Footer(Window)
    End Sub

    ''' <summary>
    ''' Adds a 60-pixel icon cell and the translated heading above the table. If this fails, the
    ''' error is only logged, and the window is built without the heading.
    ''' </summary>
    Private Sub GeneraWindowSaldaFasiMassivo_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 0

            Dim Row As New WebControls.TableRow

            Dim Cell1 As New WebControls.TableCell
            Cell1.Width = Unit.Pixel(60)
            Dim Div As New HtmlControls.HtmlGenericControl("DIV")
            Div.Attributes.Add("Class", "IconDiv Ingranaggio")
            Cell1.Controls.Add(Div)
            Row.Cells.Add(Cell1)

            Dim Cell As New WebControls.TableCell
            Cell.CssClass = "BlueCell"
            Cell.Text = Language.Translate("saldafasi_intestazione", "")
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' The URL carries no chiavefase. Instead, kfasi is appended as a fragment that closes the
    ''' JavaScript string, inserts encodeURIComponent(CheckedDataToString(container2, 'kfase')) and
    ''' reopens it. Inside AjaxExecute('...'), this picks up the keys of the checked boxes when the
    ''' button is clicked. On an exception the function returns Nothing, and the scroll table then
    ''' gets no footer.
    ''' </summary>
    Private Function GeneraWindowSaldaFasiMassivo_Tabella_Footer(ByRef Window As WebWindow.WebWindow) As WebControls.Table
        Try
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=" & Request("azione")
            Url &= "&chiaveordine=" & Request("chiaveordine")
            GeneraUrl(Url, True, True, False)
            Url += "&kfasi='+ encodeURIComponent(CheckedDataToString('" & Request("container2") & "','kfase')) + '"

            Dim Table As New WebControls.Table
            Table.CssClass = "WhiteTable"

            Dim Row As New WebControls.TableRow

            Dim CellConferma As New WebControls.TableCell
            CellConferma.Width = Unit.Percentage(100)
            CellConferma.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonConferma As New HtmlControls.HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' The onclick first switches off both keyboard lists, then posts the URL with
            ' confermato=true to container2, passing the window ID as the fifth argument.
            ButtonConferma.Attributes.Add("onclick", String.Format("DeActivateActionKeyList('{0}');DeActivateFunctionKeyList('tool{1}');AjaxExecute('{2}&confermato=true','{3}','POST','{4}');", Window.ID, Window.ID, Url, Request("container2"), Window.ID))
            ButtonConferma.Value = Language.Translate("conferma", "")
            CellConferma.Controls.Add(ButtonConferma)
            Row.Cells.Add(CellConferma)

            Table.Rows.Add(Row)

            Return Table

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks every selected key and stops at the first phase that cannot be closed. It puts that
    ''' phase's description into FaseErrore and returns "at_quantitaprodotta". When every phase
    ''' passes, FaseErrore is left untouched. The connection is used only for the description
    ''' lookup.
    ''' </summary>
    Private Function ControllaDatiSaldaFasiProduzioneMassivo(ByRef FaseErrore As String) As String
        Dim Connection As New OdbcConnection

        Try
            Connection.ConnectionString = Login.DBAziendaString
            Connection.Open()

            ' A missing kfasi parameter makes Split fail on Nothing, and the method returns the
            ' er_ key. An input of "4,,9," splits into "4", "", "9" and "", and the empty pieces
            ' are skipped.
            Dim KFasi() As String = Request("kfasi").Split(",")

            For Each Fase As String In KFasi
                If Fase.IsEmpty Then
                    Continue For
                End If
                Dim Risultato As Boolean = FunzioniOrdiniProduzione.ControllaDatiSaldaFaseProduzione(Fase)
                If Not Risultato Then
                    ' The phase is loaded again only to find its code, so that the message can
                    ' name it.
                    Dim FaseProduzione As FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Fase)
                    If FaseProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione " & Fase)
                    FaseErrore = Utility.GetCodeValue(Connection, "an_prz_fasi", FaseProduzione.CodiceFase, "CODICE", "DESCRIZIONE") & ""
                    Return "at_quantitaprodotta"
                End If
            Next

            Connection.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiSaldaFasiProduzioneMassivo"
        Finally
            If Connection.State <> ConnectionState.Closed Then Connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Closes the selected phases one at a time with separate library calls. The loop stops at the
    ''' first False result. Calls that already succeeded are not undone by this method.
    ''' </summary>
    Private Sub SaldaFasiProduzioneMassivo()
        Try
            Dim KFasi() As String = Request("kfasi").Split(",")

            For Each Fase As String In KFasi
                If Fase.IsEmpty Then
                    Continue For
                End If
                Dim Risultato As Boolean = FunzioniOrdiniProduzione.SaldaFaseProduzione(Fase, True)
                If Not Risultato Then Throw New Exception("er_SaldaFaseProduzione")
            Next

            VaiSchedaOrdine("ok_confermafineproduzione")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_confermafineproduzione")
        End Try
    End Sub
#End Region

#Region "Elimina rilevazione"
    ''' <summary>
    ''' Genera la window di conferma per l'eliminazione della rilevazione
    ''' </summary>
    Private Sub GeneraWindowEliminaRilevazione()
        ' The record key goes through Utility.ValidateString for JavaScript, and the browser wraps
        ' it in encodeURIComponent. The other keys are concatenated as they are.
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windoweliminarilevazione")

            Window.Width = 300
            Window.Height = 100

            If Language.ContainsKey("eliminarilevazione") Then Window.Title = Language("eliminarilevazione") Else Window.Title = "eliminarilevazione"
            If Language.ContainsKey("domandaeliminarilevazione") Then Window.Message += Language("domandaeliminarilevazione") Else Window.Message += "domandaeliminarilevazione"

            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            Url &= "&azione=" & Request("azione")
            ' The fragment closes and reopens the JavaScript string literal, the same technique
            ' the bulk-close footer uses for kfasi.
            Url &= "&chiaverilevazione='+ encodeURIComponent('" & Utility.ValidateString(Request("chiaverilevazione") & "", MatchType.Javascript) & "')+'"
            Url &= "&chiaveordine=" & Request("chiaveordine")
            GeneraUrl(Url, True, True, False)
            Window.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true','" & Request("container2") & "','POST');"

            Me.Controls.Add(Window)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Deletes the time recording given by chiaverilevazione, passing three True flags to the
    ''' library. A False result becomes the er_eliminarilevazione redirect.
    ''' </summary>
    Private Sub EliminaRilevazione()
        Try
            Dim Risultato As Boolean = FunzioniOrdiniProduzione.EliminaRilevazioneOre(Request("chiaverilevazione"), True, True, True)
            If Not Risultato Then Throw New Exception("er_EliminaRilevazioneOre5")

            VaiSchedaOrdine("ok_eliminarilevazione")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaOrdine("er_eliminarilevazione")
        End Try
    End Sub
#End Region

#Region "Carico Produttivo"

    ''' <summary>
    ''' Funzione di generazione della window contenente il carico produttivo settimanale.
    ''' </summary>
    Private Sub GeneraWindowVisualizzaCaricoProd()
        ' The content is built by GeneraWindowVisualizzaCaricoProd_Tabella. The close handler and
        ' the keyboard manager both use the literal ID "windowvisualizzacaricoprod", which matches
        ' the ID given to the window. The handler is appended to OnCloseWindow rather than
        ' replacing it.
        Try
            Dim WindowsDettaglio As New WebWindow.WebWindow(Login, "windowvisualizzacaricoprod", True, Request("container2"))
            If Language.ContainsKey("caricosettimanale") Then WindowsDettaglio.Title = Language("caricosettimanale") Else WindowsDettaglio.Title = "caricosettimanale"
            WindowsDettaglio.Width = 1340

            WindowsDettaglio.Height = 500

            '-- Tabella
            GeneraWindowVisualizzaCaricoProd_Tabella(WindowsDettaglio)

            WindowsDettaglio.OnCloseWindow += "DeActivateActionKeyList('windowvisualizzacaricoprod');DeActivateFunctionKeyList('toolwindowvisualizzacaricoprod');"
            Me.Controls.Add(WindowsDettaglio)

            '' gestore tastiera
            Dim ListaEnter As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Enter key targets this control's ClientID followed by _ButtonCercaCarico.
            ListaEnter.EnterKey = Me.ClientID & "_ButtonCercaCarico"
            Dim KeyManager As New ControlliGrafici.KeyboardManager(Login, ListaEnter, "windowvisualizzacaricoprod")
            Me.Controls.Add(KeyManager)

            ' Adds the same two empty DIV containers, Container4 and Container5, that the
            ' bulk-close window adds.
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
