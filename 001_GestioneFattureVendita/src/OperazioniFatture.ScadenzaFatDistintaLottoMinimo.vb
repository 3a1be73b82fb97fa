' Handles the payment schedule of a sales invoice and two checks on invoice lines, reading every
' input from the current Request. The schedule handlers validate a new due amount against what is
' still unscheduled, then insert a schedule row, delete one or recompute them all. On success each
' handler emits a SCRIPT that re-requests the "gestionescadenzefat" action into the container
' named by "container2". The line checks report whether the product has bill-of-materials children
' and whether the quantity respects the minimum lot. Two question windows repost the request with
' confermatolotto or confermadistintaesplosa flags so a later pass can act on the user's answer.
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniModalitaPagamento
Imports PWKernel.FunzioniDati
Imports PWKernel.FunzioniCollegati
Imports PWKernel.FunzioniCommesse
Imports PWKernel.FunzioniMastrini
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniServiziLegatiAProdotto
Imports PWKernel.FunzioniServiziLegatiAElemento
Imports PWKernel.Pannello_di_stampa
Imports PWKernel.FunzioniTestoAutomatico
Imports PWKernel.FunzioniDistintaBase
Imports PWKernel.FunzioniProgressivi
Imports PWKernel.FunzioniDatoreLavoro
Imports PWReport.Pannello_di_Stampa_Amministrazione
Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"
#End Region

    ''' <summary>
    ''' Returns "" when the data are acceptable, an "at_" code naming the field to correct, or
    ''' "er_controlloinserisciscadenzafat" when anything throws. A missing invoice header is thrown
    ''' and then caught, so it also yields the "er_" code. Importo and codmodpag are checked before
    ''' the header is read, so an empty amount returns "at_importo" without touching the database.
    ''' </summary>
    Private Function ControllaDatiInsScadenzaFat() As String
        Try
            Dim DataScadenza As Integer = 0
            ' An absent or invalid date leaves DataScadenza at 0, which then fails the comparison
            ' with any positive DataFattura and returns "at_datascadenza".
            If Utility.IsDate(Request("datascadenza") & "") Then
                DataScadenza = CInt(Request("datascadenza"))
            End If
            Dim Importo As Decimal = 0
            If (Request("importo") & "").Trim <> "" Then
                ' Commas are turned into dots before parsing with FormatoDecimali, so "12,50" and
                ' "12.50" give the same value.
                Importo = Decimal.Parse(Request("importo").Replace(",", "."), FormatoDecimali)
            Else
                Return "at_importo"
            End If
            If (Request("codmodpag") & "").Trim = "" Then
                Return "at_codmodpag"
            End If
            Dim Testata As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(CInt(Request("chiavefattura")))
            If Not Testata.Chiave > 0 Then
                Throw (New Exception("er_RecuperaTestataFatturaVendita"))
            End If
            ' Dates are compared as plain integers; a due date equal to the invoice date is
            ' accepted.
            If DataScadenza < Testata.DataFattura Then
                Return "at_datascadenza"
            End If
            Dim Scadenze As Decimal = 0
            Dim ListaScadenze As ArrayList = FunzioniFattureVendita.RecuperaListaScadenzeFattura(CInt(Request("chiavefattura")))
            For Each Scadenza As ScadenzaFatturaVendita In ListaScadenze
                Scadenze += Scadenza.Importo
            Next
            ' The new amount may not exceed what remains to schedule: Totale + TotaleImposte -
            ' TotaleImpSplit - vaScontoPag - TotRitenuta - existing schedules. With Totale 1000,
            ' taxes 220, the other deductions 0 and 800 already scheduled, the limit is 420, so
            ' 420 passes and 500 returns "at_importo".
            If Importo > Testata.Totale + Testata.TotaleImposte - Testata.TotaleImpSplit - Testata.vaScontoPag - Testata.TotRitenuta - Scadenze Then
                Return "at_importo"
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlloinserisciscadenzafat"
        End Try
    End Function

    ''' <summary>
    ''' Does not re-run ControllaDatiInsScadenzaFat, so the validation must be called first. All
    ''' lookups run on the same connection before the transaction starts; a failure there leaves
    ''' Transazione as Nothing and nothing to roll back. On any failure the error is only logged and
    ''' no reload script is emitted.
    ''' </summary>
    Private Sub InserisciScadenzaFat()
        Dim ConnDati As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            ConnDati.ConnectionString = Login.DBAziendaString
            ConnDati.Open()
            Dim Testata As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ConnDati, CInt(Request("chiavefattura")))
            If Not Testata.Chiave > 0 Then
                Throw (New Exception("er_RecuperaTestataFatturaVendita"))
            End If
            Dim Causale As CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(ConnDati, Testata.Causale)
            If (Causale.Codice & "").Trim = "" Then
                Throw (New Exception("er_Causale_" & Testata.Causale))
            End If
            Dim SegnoCausale As String = "+"
            ' Credit-note causali (Accredito) both pass the "-" sign and negate the amount: an
            ' entered 150 is stored as -150. An amount already entered as negative is left
            ' unchanged.
            If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Accredito Then SegnoCausale = "-"
            Dim Importo As Decimal = 0
            If (Request("importo") & "").Trim <> "" Then
                Importo = Decimal.Parse(Request("importo").Replace(",", "."), FormatoDecimali)
            End If
            If Causale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Accredito AndAlso Importo > 0 Then
                Importo *= -1
            End If
            Dim DataScadenza As Integer = 0
            If Utility.IsDate(Request("datascadenza") & "") Then
                DataScadenza = CInt(Request("datascadenza"))
            End If
            Dim ModalitaPagamento As String = ""
            If (Request("codmodpag") & "").Trim <> "" Then
                ModalitaPagamento = Request("codmodpag")
            End If
            ' An empty code in the returned record means no payment method was found, so the
            ' insert is refused.
            Dim MP As ModalitaPagamento = FunzioniModalitaPagamento.RecuperaModalitaPagamento(ConnDati, ModalitaPagamento, False)
            If (MP.Codice & "").Trim = "" Then
                Throw (New Exception("er_RecuperaModalitaPagamento_" & ModalitaPagamento))
            End If
            ' The transaction covers only the insert, because the lookups above read data without
            ' writing it.
            Transazione = ConnDati.BeginTransaction
            ' A returned value of zero or less counts as a failure; the empty string and 1 are
            ' passed as they stand.
            If FunzioniFattureVendita.InserisciScadenzaFattura(ConnDati, Transazione, CInt(Request("chiavefattura")), (MP.Codice & "").Trim, (MP.TipologiaPagamento & "").Trim, Importo, DataScadenza, "", 1, Request("note") & "", SegnoCausale) <= 0 Then
                Throw (New Exception("er_InserisciScadenzaFattura"))
            End If
            Transazione.Commit()
            ' The connection is closed before the script is built; the Finally block checks the
            ' state, so it does not close it a second time.
            ConnDati.Close()
            Dim Scr As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim ParString As String = "app=" & CStr(Request("app"))
            ParString &= "&page=" & Request("page")
            ParString &= "&azione=gestionescadenzefat"
            GeneraUrl(ParString, False, False, True)
            ' The URL's GeneraUrl fragments run in the browser; the container is JavaScript-encoded
            ' because it sits inside a single-quoted literal.
            ' The script reloads the schedule window after switching off its key lists.
            Scr.InnerHtml = "DeActivateActionKeyList('windowscadenzefat');DeActivateFunctionKeyList('toolwindowscadenzefat');AjaxExecute('" & ParString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2")) & "") & "','POST','windowscadenzefat')"
            Me.Controls.Add(Scr)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If
        Finally
            If Not ConnDati.State = ConnectionState.Closed Then
                ConnDati.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the schedule row and then refreshes the invoice header with the flags passed as they
    ''' stand. The header is refreshed only when the delete reports success. Any failure is only
    ''' logged and no reload script is emitted.
    ''' </summary>
    Private Sub EliminaScadenzaFat()
        Try
            If Not FunzioniFattureVendita.EliminaScadenzaFattura(CInt(Request("chiavescadenza"))) Then
                Throw (New Exception("er_EliminaScadenzaFattura_" & Request("chiavescadenza")))
            End If
            ' Integer.Parse throws on an empty or non-numeric chiavefattura, which lands in the
            ' Catch after the row is already deleted.
            If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(Integer.Parse((Request("chiavefattura") & "").Trim), True, "eliminascadenzafat", True, True, False, False) Then
                Throw (New Exception("er_AggiornaTestataFatVen_"))
            End If
            Dim Scr As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim ParString As String = "app=" & CStr(Request("app"))
            ParString &= "&page=" & Request("page")
            ParString &= "&azione=gestionescadenzefat"
            GeneraUrl(ParString, False, False, True)
            Scr.InnerHtml = "DeActivateActionKeyList('windowscadenzefat');DeActivateFunctionKeyList('toolwindowscadenzefat');AjaxExecute('" & ParString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2")) & "") & "','POST','windowscadenzefat')"
            Me.Controls.Add(Scr)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the whole schedule of the invoice inside a single transaction, rolling back and
    ''' logging if AggiornaScadenzeFattura returns False or throws.
    ''' </summary>
    Private Sub RicalcolaScadAuto()
        Dim ConnDati As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            ConnDati.ConnectionString = Login.DBAziendaString
            ConnDati.Open()
            Transazione = ConnDati.BeginTransaction
            If Not FunzioniFattureVendita.AggiornaScadenzeFattura(ConnDati, Transazione, CInt(Request("chiavefattura"))) Then
                Throw (New Exception("er_AggiornaScadenzeFattura_" & Request("chiavefattura")))
            End If
            Transazione.Commit()
            ConnDati.Close()
            Dim Scr As New HtmlControls.HtmlGenericControl("SCRIPT")
            Dim ParString As String = "app=" & CStr(Request("app"))
            ParString &= "&page=" & Request("page")
            ParString &= "&azione=gestionescadenzefat"
            GeneraUrl(ParString, False, False, True)
            ' Unlike the insert and delete handlers, this script does not deactivate the window's
            ' key lists and passes no window name to AjaxExecute.
            Scr.InnerHtml = "AjaxExecute('" & ParString & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2")) & "") & "','POST')"
            Me.Controls.Add(Scr)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If
        Finally
            If Not ConnDati.State = ConnectionState.Closed Then
                ConnDati.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Returns False when the product has bill-of-materials children, meaning the line needs the
    ''' explode question. It also returns False when anything throws. In every other case, including
    ''' the parameter being off, it returns True.
    ''' </summary>
    Private Function ControlloDistinta() As Boolean
        'se c'è il parametro DISTINTABASEELOS a true
        Dim ConnAzi As New Odbc.OdbcConnection
        Try
            ' The parameter must exist and parse as a Boolean; a value other than "True" or
            ' "False" makes Boolean.Parse throw, so the method returns False.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                ' Row types "4" and "5" skip the check. The comparison is on the raw string, so a
                ' value with spaces is not skipped.
                If (Request("tiporiga") & "" <> "5") AndAlso (Request("tiporiga") & "" <> "4") Then
                    ConnAzi.ConnectionString = Login.DBAziendaString
                    ConnAzi.Open()
                    Dim FunzioniDistintaBase As New PWKernel.FunzioniDistintaBase(Login)
                    Dim REFPRODU As String = Request("prodotto") & ""
                    ' Children are looked up as of today's date, written as a yyyyMMdd integer,
                    ' with an empty last argument.
                    Dim OkFiglio As Boolean = FunzioniDistintaBase.PresenzaFigli(ConnAzi, REFPRODU, CInt(Date.Now.ToString("yyyyMMdd")), "")
                    If OkFiglio Then Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not ConnAzi.State = ConnectionState.Closed Then
                ConnAzi.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the quantity is below the minimum lot or, with multiples enabled, not a
    ''' whole multiple of it. Rows whose tiporiga is not 1 always pass. An empty or non-numeric
    ''' tiporiga or quantita throws, so the method returns False.
    ''' </summary>
    Private Function ControlloLottoMinimo() As Boolean
        Dim ConnAzi As New Odbc.OdbcConnection
        Try
            If CDbl(Request("tiporiga") & "") = 1 Then
                If ConnAzi.State = ConnectionState.Closed Then
                    ConnAzi.ConnectionString = Login.DBAziendaString
                    ConnAzi.Open()
                End If
                'checare sempre lotto minimo
                Dim Anagrafica As PWKernel.FunzioniElementi.AnagraficaElementi
                ' With a chiaveddt present, the customer is the original holder on the invoice
                ' header; otherwise it is the intestatario sent with the request.
                If (Request("chiaveddt") & "") <> "" Then
                    Dim Testata As TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(ConnAzi, CInt(Request("chiavefattura")))
                    If Not Testata.Chiave > 0 Then
                        Throw (New Exception("er_RecuperaTestataFatturaVendita"))
                    End If
                    Anagrafica = FunzioniElementi.PrelevaAnagraficaElementi(ConnAzi, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.Sede, False, False, False, False, False)
                Else
                    Anagrafica = FunzioniElementi.PrelevaAnagraficaElementi(ConnAzi, Request("intestatario"), FunzioniElementi.ModalitaRecuperoindirizzi.Sede, False, False, False, False, False)
                End If
                Dim DataDoc As Integer = CInt(Date.Now.ToString("yyyyMMdd"))
                Dim RDAPrec As String = ""
                Dim REFPRODU As String = Request("prodotto") & ""
                ' A customer-specific product reference at today's date takes precedence; Chiave 0
                ' means none exists, and the product master's values are used instead.
                Dim Referenza As ReferenzaProdotto = FunzioniProdotti.RecuperaReferenza(ConnAzi, REFPRODU, Anagrafica.Codice, DataDoc)
                If Referenza.Chiave <> 0 Then
                    ' A reference LottoMinimo of 0 can never exceed a non-negative quantity, so it
                    ' needs no explicit guard here. With LottoMinimo 10, a quantity of 8 fails
                    ' this test.
                    If Referenza.LottoMinimo > Decimal.Parse(Request("quantita")) Then
                        Return False
                    ElseIf Referenza.UtilizzaMultipliLottoMin AndAlso Referenza.LottoMinimo > 0 Then
                        ' Decimal Mod allows fractional lots. With LottoMinimo 10, a quantity of
                        ' 25 leaves 5 and fails, while 30 passes; with LottoMinimo 0.5, a quantity
                        ' of 2.5 leaves 0 and passes.
                        If Decimal.Parse(Request("quantita")) Mod Referenza.LottoMinimo <> 0 Then
                            Return False
                        End If
                    End If
                Else
                    Dim Prodotto As Prodotto = FunzioniProdotti.PrelevaProdotto(ConnAzi, REFPRODU, False, False)
                    ' A product LottoMinimo of 0 means no minimum, with or without multiples.
                    If Prodotto.LottoMinimo > 0 AndAlso Prodotto.LottoMinimo > Decimal.Parse(Request("quantita")) Then
                        Return False
                    ElseIf Prodotto.UtilizzaMultipliLottoMin AndAlso Prodotto.LottoMinimo > 0 Then
                        If Decimal.Parse(Request("quantita")) Mod Prodotto.LottoMinimo <> 0 Then
                            Return False
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not ConnAzi.State = ConnectionState.Closed Then
                ConnAzi.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Shows a yes/no window asking whether to continue despite the minimum lot. Both answers
    ''' repost every form field plus confermatolotto, so the same request can be processed again
    ''' with the user's choice.
    ''' </summary>
    Private Sub GeneraWindowForzaLotto()
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windowforzalotto")
            Window.Width = 300
            Window.Height = 100
            ' When a label is missing from Language, the key itself is shown as text.
            If Language.ContainsKey("forzarelotto") Then
                Window.Title = Language("forzarelotto")
            Else
                Window.Title = "forzarelotto"
            End If
            If Language.ContainsKey("lottominimononrispettatocontinuare") Then
                Window.Message &= Language("lottominimononrispettatocontinuare")
            Else
                Window.Message &= "lottominimononrispettatocontinuare"
            End If
            Dim ParString As String = ""
            ' Only keys posted in the form are carried over. Request(Key) looks each value up
            ' across all request collections, and ValidateString filters it with mode 5. The
            ' resulting string starts with "&".
            For Each Key As String In Request.Form.AllKeys
                ParString &= "&" & Key & "=" & Utility.ValidateString(Request(Key) & "", 5)
            Next
            ' The whole parameter string is JavaScript-encoded because it sits inside a
            ' single-quoted literal. The Yes and No actions differ only in the value of
            ' confermatolotto.
            Window.ActionOnYes = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(ParString & "&confermatolotto=true") & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2")) & "") & "','POST');"
            Window.ActionOnNo = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(ParString & "&confermatolotto=false") & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2")) & "") & "','POST');"
            Me.Controls.Add(Window)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the question on exploding the bill of materials, reusing the "windowforzalotto" window
    ''' id. Unlike the lot window, it rebuilds an explicit list of line fields instead of copying
    ''' every posted key.
    ''' </summary>
    Private Sub GeneraWindowEsplodiDistinta()
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windowforzalotto")
            Window.Width = 300
            Window.Height = 100
            If Language.ContainsKey("esplodidistinta") Then
                Window.Title = Language("esplodidistinta")
            Else
                Window.Title = "esplodidistinta"
            End If
            If Language.ContainsKey("esplodidistintadettaglio") Then
                Window.Message &= Language("esplodidistintadettaglio")
            Else
                Window.Message &= "esplodidistintadettaglio"
            End If
            Dim ParString As String = ""
            ' Reassigns the empty start value, so the string begins with "app=" rather than "&".
            ParString = "app=" & CStr(Request("app"))
            ParString &= "&page=" & Request("page")
            ParString &= "&azione=" & Request("azione")
            ParString &= "&chiaveriga=" & Request("chiaveriga")
            ParString &= "&prodotto=" & Request("prodotto")
            ParString &= "&dataconsegnarichiesta=" & Request("dataconsegnarichiesta")
            ParString &= "&dataconsegnaconfermata=" & Request("dataconsegnaconfermata")
            ParString &= "&iva=" & Request("iva")
            ParString &= "&quantita=" & Request("quantita")
            ParString &= "&prezzo=" & Request("prezzo")
            ParString &= "&sconto1=" & Request("sconto1")
            ParString &= "&sconto2=" & Request("sconto2")
            ParString &= "&sconto3=" & Request("sconto3")
            ParString &= "&sconto4=" & Request("sconto4")
            ParString &= "&sconto5=" & Request("sconto5")
            ParString &= "&sconto6=" & Request("sconto6")
            ParString &= "&sconto7=" & Request("sconto7")
            ParString &= "&sconto8=" & Request("sconto8")
            ParString &= "&sconto9=" & Request("sconto9")
            ParString &= "&datariferimenti=" & Request("datariferimenti")
            ParString &= "&riferimenti=" & Request("riferimenti")
            ParString &= "&nota=" & Request("nota")
            ParString &= "&riportanotasufattura=" & Request("riportanotasufattura")
            ParString &= "&chiavelistinoprec=" & Request("chiavelistinoprec")
            ParString &= "&capozona=" & Request("capozona")
            ParString &= "&provvigionecapozona=" & Request("provvigionecapozona")
            ParString &= "&agente=" & Request("agente")
            ParString &= "&provvigioneagente=" & Request("provvigioneagente")
            ParString &= "&negozio=" & Request("negozio")
            ParString &= "&provvigionenegozio=" & Request("provvigionenegozio")
            ParString &= "&magazzino=" & Request("magazzino")
            ' The values above are encoded; GeneraUrl's fragments, added after, run in the quoted literal.
            ParString = System.Web.HttpUtility.JavaScriptStringEncode(ParString)
            GeneraUrl(ParString, True, True, True)
            ' Both answers send confermato=true and differ only in confermadistintaesplosa. They
            ' forward the confermatolotto value received, so the earlier lot answer travels with
            ' either choice.
            Window.ActionOnYes = "AjaxExecute('" & ParString & "&confermato=true&confermadistintaesplosa=true&confermatolotto=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("confermatolotto") & "") & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2")) & "") & "','POST');"
            Window.ActionOnNo = "AjaxExecute('" & ParString & "&confermato=true&confermadistintaesplosa=false&confermatolotto=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("confermatolotto") & "") & "','" & System.Web.HttpUtility.JavaScriptStringEncode(CStr(Request("container2")) & "") & "','POST');"
            Me.Controls.Add(Window)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
