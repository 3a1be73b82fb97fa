' Handles a sales invoice's accruals and deferrals, the CONAI exemption flag on its rows, the
' minimum-amount check for virtual stamp duty, and a few recalculation actions. The action
' handlers share one shape: open an ODBC connection, begin a transaction, call
' FunzioniFattureVendita routines that take that connection and transaction, commit, and then call
' VaiSchedaFattura with an ok_ or er_ message key to reload the invoice screen. On any exception
' they log it, roll back if a transaction was started, and report the er_ key instead. The window
' builders add controls to Me.Controls and wire their buttons to AjaxExecute, which posts request
' values back to the page.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports PWKernel.FunzioniFattureVendita

Imports PWKernel.FunzioniContabilita
Imports PWKernel.FunzioniDocumenti
Imports PWKernel.FunzioniDate

Imports PWKernel.FunzioniDB
Imports System.Globalization
Imports System.Math
Imports System.Data
Imports PWKernel.FunzioniCicloAttivo
Imports System.Web
Imports WebWindow
Imports TelnoVan.Extensions
Imports TelnoVan
Imports System.IO
Imports PWKernel

Partial Public Class OperazioniFatture
    Inherits UserControl

#Region "Variabili"

#End Region

#Region "Diversi"


    ''' <summary>
    ''' Threshold used by ControllaDatiBollo: an invoice total in company currency below it makes
    ''' the check fail. At its Decimal default of zero, no non-negative total falls below it.
    ''' </summary>
    Private ImportoFatturaMinBollo As Decimal

#End Region

#Region "Window RateiRisconti"

    ''' <summary>
    ''' Builds a one-row footer whose single right-aligned cell spans five columns. The delete
    ''' button appears only when PresenzaRatei is true. The confirm button always appears and posts
    ''' UrlConferma. UrlConferma is only read here, never reassigned. On an exception the error is
    ''' logged and Nothing is returned, so callers must handle a missing footer.
    ''' </summary>
    Private Function GeneraWindowRateoRisconto_Tabella_Footer(ByRef UrlConferma As String, ByVal PresenzaRatei As Boolean) As Table
        Try
            Dim Tabella As New Table
            Dim Riga As TableRow
            Dim Cella As TableCell

            Dim Url As String = ""

            Dim ButtonDelete As HtmlInputButton = Nothing
            Dim ButtonConferma As HtmlInputButton = Nothing
            Dim Datatest As TextBox = Nothing


            Tabella.CssClass = "WhiteTable"

            Riga = New TableRow

            Cella = New TableCell
            Cella.Width = Unit.Percentage(100)
            Cella.ColumnSpan = 5
            Cella.HorizontalAlign = HorizontalAlign.Right

            ' button elimina
            If PresenzaRatei Then
                ButtonDelete = New HtmlInputButton
                ButtonDelete.ID = "ButtonDelete"
                ButtonDelete.Attributes.Add("class", "ButtonRed")
                ' The URL carries the current app and page values, so the delete request goes back
                ' to the same page with azione=eliminarateorisconto.
                Url = "app=" & Request("app")
                Url &= "&page=" & Request("page")
                Url &= "&azione=eliminarateorisconto"
                GeneraUrl(Url, False, False, True)
                ' The click first deactivates the action and function key lists registered under
                ' the window's names. It then posts into the container named by container2. That
                ' value is JavaScript-encoded so it cannot break out of the single-quoted
                ' argument.
                ButtonDelete.Attributes.Add("onclick", "DeActivateActionKeyList('windowrateorisconto');DeActivateFunctionKeyList('toolwindowrateorisconto');AjaxExecute('" & Url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrateorisconto');")
                ButtonDelete.Value = Language.Translate("elimina")
                Cella.Controls.Add(ButtonDelete)
            End If

            'button conferma
            ButtonConferma = New HtmlInputButton()
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Appends confermato=true to the caller's URL, so the posted request can be told apart
            ' from the first one that opened the window.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowrateorisconto');DeActivateFunctionKeyList('toolwindowrateorisconto');AjaxExecute('" & UrlConferma & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST','windowrateorisconto');")
            ButtonConferma.Value = Language.Translate("conferma")
            Cella.Controls.Add(ButtonConferma)

            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Return Tabella

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the whole set of accrual/deferral rows for an invoice. Existing rows are deleted
    ''' first, then rows 1 to ncontixratris are inserted from the posted fields. Everything runs in
    ''' one transaction, so any bad row rolls back the deletions as well and the previous set
    ''' survives.
    ''' </summary>
    Private Sub GestioneRateoRisconto()
        Dim DBAzienda As New OdbcConnection
        Dim TransazioneDB As OdbcTransaction = Nothing

        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TransazioneDB = DBAzienda.BeginTransaction

            Dim TestataFattura As TestataFatturaVendita
            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBAzienda, TransazioneDB, CInt(Request("chiavefattura")))
            ' A key of zero or less means the header was not found. Throwing here sends control to
            ' the rollback path.
            If TestataFattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
            End If

            Dim TipoRateoRisconto As FunzioniContabilita.TipoRateoRisconto = -1
            Dim Importo As Decimal = 0
            Dim ImportoVal As Decimal = 0
            Dim CcAnalitica As Boolean = False

            ' eliminiamo tutti i rateo_risconto legati alla fattura
            Dim ListaRisconti As ArrayList = FunzioniFattureVendita.RecuperaListaRateiRiscontiDaKFatt(DBAzienda, TransazioneDB, TestataFattura.Chiave)
            ' Deleting before inserting means a resubmitted form replaces the rows rather than
            ' duplicating them.
            If ListaRisconti IsNot Nothing AndAlso ListaRisconti.Count > 0 Then
                For Each Rateo As RateoRiscontoFatVen In ListaRisconti
                    If Not FunzioniFattureVendita.EliminaRateoRiscontro(DBAzienda, TransazioneDB, Rateo.Chiave) Then
                        Throw New Exception("er_EliminaRateoRiscontro_" & Rateo.Chiave)
                    End If
                Next
            End If

            ' inseriamo a DB solamente quelle che hanno senso, ovvero con tipo diverso da -1
            Dim NumeroConti As Integer = Integer.Parse((Request("ncontixratris") & "").Trim)
            ' ncontixratris must be a valid integer: an empty or missing value makes Integer.Parse
            ' throw and the whole operation roll back. A value of 0 skips the loop, so the net
            ' effect is deleting every existing row.
            For i = 1 To NumeroConti
                ' Values are reset on each pass so a skipped or partial row cannot inherit the
                ' previous row's type, amounts or analytic flag.
                TipoRateoRisconto = -1
                Importo = 0
                ImportoVal = 0
                CcAnalitica = False

                ' The analytic flag is read only when present. Boolean.Parse accepts "true" or
                ' "false" in any letter case and throws on anything else.
                If (Request("checkanalitica_" & i) & "").Trim <> "" Then CcAnalitica = Boolean.Parse((Request("checkanalitica_" & i) & "").Trim)

                ' Rows whose type is empty or equals -1 are the "no accrual/deferral" choice and
                ' are skipped without being inserted. For example, rateorisconto_3 = "-1" leaves
                ' row 3 out.
                If (Request("rateorisconto_" & i) & "").Trim = "" OrElse CType((Request("rateorisconto_" & i) & "").Trim, Double) = -1 Then Continue For
                TipoRateoRisconto = CType((Request("rateorisconto_" & i) & "").Trim, Integer)

                ' Commas are turned into dots before parsing with FormatoDecimali. The importo_
                ' field is read without the & "" guard, so a missing field throws. The currency
                ' amount is the company-currency amount divided by the exchange rate: importo 100
                ' with Cambio 1.25 gives 80. A zero rate throws and rolls everything back.
                Importo = Decimal.Parse(Request("importo_" & i).Replace(",", "."), FormatoDecimali)
                ImportoVal = Importo / TestataFattura.Cambio

                ' The competence start and end dates are converted to Integer, so empty or
                ' non-numeric date fields throw. A returned key of zero or less counts as a failed
                ' insert.
                If FunzioniFattureVendita.InserisciRateoRiscontoFattVen(DBAzienda,
                                                                       TransazioneDB,
                                                                       TestataFattura.Chiave,
                                                                       TipoRateoRisconto,
                                                                       (Request("conto_" & i) & "").Trim,
                                                                       CType((Request("datacompini_" & i) & "").Trim, Integer),
                                                                       CType((Request("datacompfine_" & i) & "").Trim, Integer),
                                                                       TestataFattura.Valuta,
                                                                       TestataFattura.Cambio,
                                                                       Importo,
                                                                       ImportoVal,
                                                                       (Request("desc_" & i) & "").Trim,
                                                                       CcAnalitica) <= 0 Then
                    Throw New Exception("er_InserisciRateoRiscontoFattFor_" & (Request("chiavefattura") & "").Trim)
                End If
            Next

            ' Commit comes before close. The Finally block closes the connection only when it is
            ' still open, so the double close is harmless.
            TransazioneDB.Commit()
            DBAzienda.Close()

            ' ricarico tutto
            VaiSchedaFattura("ok_gestionerateorisconto")

        Catch ex As Exception
            ' If the connection failed to open, TransazioneDB is still Nothing and no rollback is
            ' attempted; the error message is still shown.
            Utility.LogRecord(ex, Login.Utente)
            If TransazioneDB IsNot Nothing Then TransazioneDB.Rollback()
            VaiSchedaFattura("er_gestionerateorisconto")
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Removes every accrual/deferral row of the invoice through a single call keyed on
    ''' chiavefattura. The call runs inside a transaction, and a False return is turned into an
    ''' exception so the rollback runs.
    ''' </summary>
    Private Sub EliminaRateoRisconto()
        Dim DBAzienda As New OdbcConnection
        Dim TransazioneDB As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            TransazioneDB = DBAzienda.BeginTransaction

            If Not FunzioniFattureVendita.EliminaRateoRiscontroDaKFatt(DBAzienda, TransazioneDB, CInt((Request("chiavefattura") & "").Trim)) Then
                Throw New Exception("er_EliminaRateoRiscontroDaKFatt_" & (Request("chiavefattura") & "").Trim)
            End If

            TransazioneDB.Commit()
            DBAzienda.Close()

            VaiSchedaFattura("ok_eliminarateorisconto")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If TransazioneDB IsNot Nothing Then TransazioneDB.Rollback()
            VaiSchedaFattura("er_eliminarateorisconto")
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

#End Region

#Region "Esenzioni"

    ''' <summary>
    ''' Sets the CONAI exemption to True for the keys in chiavirighechecked and to False for those
    ''' in chiavirigheunchecked. The key-list format is left to ModificaEsenzioneConaiDaListaChiavi.
    ''' Both connections use the company connection string. Only DBGenerale carries the transaction;
    ''' DBAzienda is handed to the header update without one.
    ''' </summary>
    Private Sub ImpostaEsenzioneConai()
        Dim DBAzienda As New OdbcConnection
        Dim DBGenerale As New OdbcConnection
        Dim TransazioneDB As OdbcTransaction = Nothing

        Try
            ' With both lists empty, the user is warned and the method returns before any
            ' connection opens. The Finally block then finds both connections closed.
            If (Request("chiavirighechecked") & "").Trim = "" AndAlso (Request("chiavirigheunchecked") & "").Trim = "" Then
                VaiSchedaFattura("at_nessunarigaselezionata")
                Exit Sub
            End If

            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            DBGenerale.ConnectionString = Login.DBAziendaString
            DBGenerale.Open()

            TransazioneDB = DBGenerale.BeginTransaction

            ' Records whether either list was applied, so the header's last-modified data is
            ' updated only when some row actually changed.
            Dim FatturaModificata As Boolean = False
            If (Request("chiavirighechecked") & "").Trim <> "" Then
                If Not FunzioniFattureVendita.ModificaEsenzioneConaiDaListaChiavi(DBGenerale, TransazioneDB, (Request("chiavirighechecked") & "").Trim, True) Then
                    Throw New Exception("er_ModificaEsenzioneConaiDaListaChiavi_" & (Request("chiavirighechecked") & "").Trim)
                End If
                FatturaModificata = True
            End If

            If (Request("chiavirigheunchecked") & "").Trim <> "" Then
                If Not FunzioniFattureVendita.ModificaEsenzioneConaiDaListaChiavi(DBGenerale, TransazioneDB, (Request("chiavirigheunchecked") & "").Trim, False) Then
                    Throw New Exception("er_ModificaEsenzioneConaiDaListaChiavi_" & (Request("chiavirigheunchecked") & "").Trim)
                End If
                FatturaModificata = True
            End If

            If FatturaModificata Then
                ' la fattura è stata modificato => modifico data ultima mod.
                If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(DBGenerale, TransazioneDB, DBAzienda, CInt(Request("chiavefattura")), True, "", True, True, False, False) Then
                    Throw New Exception("er_AggiornaTestataOrdineVendita_" & Request("chiaveordine"))
                End If
            End If

            ' Committing before either close keeps the flag changes and the header update together
            ' as one unit.
            TransazioneDB.Commit()
            DBGenerale.Close()
            DBAzienda.Close()
            VaiSchedaFattura("ok_settaesenzconai")

        Catch ex As Exception
            ' Rollback happens before logging, so the transaction is released even if logging is
            ' slow.
            If TransazioneDB IsNot Nothing Then TransazioneDB.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_settaesenzconai")

        Finally
            If DBGenerale.State <> ConnectionState.Closed Then DBGenerale.Close()
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

#End Region

#Region "Bollo"

    ''' <summary>
    ''' Returns False only when a virtual stamp is requested, the VAT exemption code is greater than
    ''' zero, and the invoice total in company currency is below ImportoFatturaMinBollo. It also
    ''' returns False on any error. For example, bollovirtuale=true, esenzioneiva=2, threshold 100
    ''' and total 80 gives False. A missing esenzioneiva counts as 0, which gives True.
    ''' </summary>
    Private Function ControllaDatiBollo() As Boolean
        Try
            'controlla l'importo fattura 
            Dim inesenzioneiva As Integer = 0
            If (Request("esenzioneiva") & "") <> "" Then
                inesenzioneiva = Integer.Parse(Request("esenzioneiva") & "")
            End If
            Dim inbollovirtuale As Boolean = False
            If (Request("bollovirtuale") & "").Trim <> "" Then
                inbollovirtuale = Boolean.Parse(Request("bollovirtuale"))
            End If
            If inbollovirtuale AndAlso inesenzioneiva > 0 Then
                'controlla l'importo della fattura 
                Dim TestataFattura As TestataFatturaVendita
                ' Uses the overload without a connection argument, since this check only reads.
                TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Integer.Parse(Request("chiavefattura")))
                If TestataFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & Integer.Parse(Request("chiavefattura")))
                End If
                If TestataFattura.TotaleValAzienda < ImportoFatturaMinBollo Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An error gives the same False as a below-threshold total, so the caller cannot tell
            ' the two apart.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows a yes/no question about the minimum invoice value for virtual stamp duty. Both answers
    ''' re-post every submitted form field, adding confermatobollo=true or false, so the original
    ''' action can run again with the user's choice.
    ''' </summary>
    Private Sub GeneraWindowProseguiEsenzione()
        Try
            Dim WindowQuestion As New QuestionWindow(Login, "windowbollovirtuale")
            WindowQuestion.Width = 300
            WindowQuestion.Height = 200

            If Language.ContainsKey("bollovirtuale") Then
                WindowQuestion.Title = Language("bollovirtuale")
            Else
                WindowQuestion.Title = "bollovirtuale"
            End If

            If Language.ContainsKey("valoreminfattperbollovirtuale") Then
                WindowQuestion.Message &= Language("valoreminfattperbollovirtuale")
            Else
                WindowQuestion.Message &= "valoreminfattperbollovirtuale"
            End If

            Dim UrlOk As String = ""
            ' The query string is rebuilt from all form keys. Keys are JavaScript-encoded, and
            ' values are passed through Utility.ValidateString with the Alfanumerico match type
            ' before being embedded in the script.
            For Each key As String In Request.Form.AllKeys
                UrlOk &= "&" & HttpUtility.JavaScriptStringEncode(key & "") & "=" & Utility.ValidateString(Request(key) & "", TelnoVan.TelnoVan.MatchType.Alfanumerico)
            Next
            WindowQuestion.ActionOnYes = "AjaxExecute('" & UrlOk & "&confermatobollo=true','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            WindowQuestion.ActionOnNo = "AjaxExecute('" & UrlOk & "&confermatobollo=false','" & HttpUtility.JavaScriptStringEncode(Request("container2") & "") & "','POST');"
            Me.Controls.Add(WindowQuestion)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Funzioni Extra"

    ''' <summary>
    ''' Recalculates the invoice header through the overload that takes no connection. The outcome
    ''' is reported with the ok_ricalcolatestata or er_ricalcolatestata key.
    ''' </summary>
    Private Sub AggiornaTestataFatturaVendita()
        Try
            If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(CInt(Request("chiavefattura")), False, "", True, True, True, False) Then
                Throw New Exception("er_AggiornaTestataFatturaVendita_" & Request("chiavefattura"))
            End If
            VaiSchedaFattura("ok_ricalcolatestata")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_ricalcolatestata")
        End Try
    End Sub

    ''' <summary>
    ''' Recalculates the active-cycle links for the invoice on a plain connection with no
    ''' transaction. The request key is spelled chiaveFattura here, but HttpRequest lookups ignore
    ''' letter case, so it matches chiavefattura.
    ''' </summary>
    Private Sub CalcolaLegami()
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            If Not FunzioniLegami.RicalcolaLegamiCicloAtt_FatVen(DBAzienda, CInt(Request("chiaveFattura") & "")) Then
                Throw New Exception("er_RicalcolaLegamiCicloAtt_FatVen_" & (Request("chiaveFattura")) & "")
            End If
            DBAzienda.Close()

            VaiSchedaFattura("ok_calcolalegami")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_calcolalegami")

        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub
#End Region

#Region "Applica Bollo Virtuale"

    Private Sub GeneraWindowAppBolloVirt()
        Try
            ' The window is created inside the container named by container2 and added to the page
            ' before its table is filled.
            Dim Window As New WebWindow.WebWindow(Login, "windowappbollovirt", True, Request("container2"))
            If Language.ContainsKey("appbollovirt") Then Window.Title = Language("appbollovirt") Else Window.Title = "appbollovirt"
            Window.Width = 600
            Window.Height = 400
            ' Closing the window deactivates the same two key-list names that the KeyboardManagers
            ' below register.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowappbollovirt');DeActivateFunctionKeyList('toolwindowappbollovirt');"
            Me.Controls.Add(Window)

            ' Tabella
            Me.GeneraWindowAppBolloVirt_Tabella(Window)

            ' Bottoni
            Dim KeyboardManagerAct As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowappbollovirt")
            Me.Controls.Add(KeyboardManagerAct)

            Dim KeyboardManagerFun As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowappbollovirt")
            Me.Controls.Add(KeyboardManagerFun)

            ' Two empty divs with fixed IDs Container4 and Container5 are added after the window,
            ' so scripts can find them by ID.
            Dim Div As HtmlGenericControl = New HtmlGenericControl("DIV")
            Div.ID = "Container4"
            Me.Controls.Add(Div)

            Div = New HtmlGenericControl("DIV")
            Div.ID = "Container5"
            Me.Controls.Add(Div)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a header table to the window: a 60-pixel icon cell followed by the translated
    ''' explanation text. Window is passed ByRef, but only its Controls collection is changed.
    ''' </summary>
    Private Sub GeneraWindowAppBolloVirt_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 3
            Dim Riga As TableRow
            Dim Cella As TableCell
            Dim Icona As HtmlGenericControl

            Riga = New TableRow

            Cella = New TableCell
            Cella.Width = Unit.Pixel(60)
            Icona = New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv FattureVendita")
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            ' When no translation exists, the key itself is shown, following the same fallback
            ' pattern as the window titles.
            If Language.ContainsKey("spiegazioneappbollovirt") Then Cella.Text = Language("spiegazioneappbollovirt") Else Cella.Text = "spiegazioneappbollovirt"
            Riga.Cells.Add(Cella)

            Tabella.Rows.Add(Riga)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
