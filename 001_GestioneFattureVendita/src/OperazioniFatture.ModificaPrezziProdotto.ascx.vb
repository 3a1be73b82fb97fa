' Sales-invoice operations handled by this part of the user control: a price-change window header
' with three mode choices, price-change validation and execution, list-price recalculation for a
' whole invoice or a single row, removal and addition of rows tied to a DDT key, validation of an
' inserted or edited invoice row, and an obsolete-product check with a prompt that offers a
' replacement. Nearly all input comes from Request values such as modmodprezzo, chiavefattura,
' prodotto and container2, plus feature flags in ListaParametri and Login. The check functions
' return an empty string when the data passes and an at_ or er_ code otherwise. The action
' routines report their outcome through VaiSchedaFattura with an ok_ or er_ code, logging any
' exception first. The obsolete-product prompt and the obsolescence check cooperate through the
' prodottoobsoleto field, which records a product the user chose to keep.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.IO

Imports TelnoVan.TelnoVan
Imports PWKernel

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Modifica Prezzi"
    ''' <summary>
    ''' Genera la window Modifica Prezzi Prodotto
    ''' </summary>
    ''' <param name="Window">Window a cui appartengono le tab sottostanti</param>
    Private Sub GeneraWindowModificaPrezziProdotto_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Any exception is only logged, and because the table is added to Window as the last step,
        ' a failure leaves the window without this header.
        Try
            Dim Tabella As New Table

            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100.0)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            ' Each request value is JavaScript-string-encoded because Url ends up inside a
            ' single-quoted JavaScript literal in the radios' onchange handlers.
            Dim Url As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Url &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Url &= "&azione=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' The modmodprezzo part closes the JavaScript string, concatenates the browser-side
            ' result of CheckedDataToString on the mode cell, and reopens the string. The chosen
            ' mode is therefore read in the browser when the handler fires, not when the page is
            ' built. The id passed pairs with the cellModModPrezzo ID given to the title cell
            ' below.
            Url &= "&modmodprezzo='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_cellModModPrezzo','value')) +'"
            GeneraUrl(Url, False, False, True)

            Dim Row As New TableRow
            Dim Cell As TableCell

            Cell = New TableCell
            Cell.Width = Unit.Pixel(60)
            Dim DivIcon As New HtmlGenericControl("DIV")
            DivIcon.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell.Controls.Add(DivIcon)
            Row.Cells.Add(Cell)

            ' This cell holds the title and all three radios, so its client id is the scope
            ' CheckedDataToString reads the checked mode from.
            Cell = New TableCell
            Cell.Width = Unit.Pixel(400)
            Cell.CssClass = "BlueCell"
            Cell.ID = "cellModModPrezzo"
            Dim TitleLabel As New Label
            ' Missing translations fall back to the key itself; the same pattern is used for every
            ' label and title in this file.
            If Language.ContainsKey("modificaprezzi") Then
                TitleLabel.Text = Language("modificaprezzi")
            Else
                TitleLabel.Text = "modificaprezzi"
            End If
            Cell.Controls.Add(TitleLabel)

            ' The three radios share the Name modalita, so the browser keeps only one checked;
            ' each Value is the mode string that comes back as modmodprezzo.
            Dim Radio1 As New HtmlInputRadioButton
            Radio1.ID = "radioMod1"
            Radio1.Name = "modalita"
            Radio1.Value = "prezziprodotto"
            Radio1.Attributes.Add("class", "floatLeft")
            ' Changing the mode disables the window's action and function key lists, then re-posts
            ' to container2, so the window is rebuilt for the newly chosen mode.
            Radio1.Attributes.Add("onchange", "DeActivateActionKeyList('windowmodificaprezziprodotto');DeActivateFunctionKeyList('toolwindowmodificaprezziprodotto');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificaprezziprodotto');")
            ' A blank or missing modmodprezzo selects this first radio, making prezziprodotto the
            ' default shown mode; values are trimmed, so " prezziprodotto " also matches.
            If If(Request("modmodprezzo"), "").Trim() = "" OrElse If(Request("modmodprezzo"), "").Trim() = "prezziprodotto" Then
                Radio1.Checked = True
            End If
            Cell.Controls.Add(Radio1)
            Dim RadioLabel1 As New Label
            If Language.ContainsKey("modificaprezziprodotto") Then
                RadioLabel1.Text = Language("modificaprezziprodotto")
            Else
                RadioLabel1.Text = "modificaprezziprodotto"
            End If
            Cell.Controls.Add(RadioLabel1)

            Dim Radio2 As New HtmlInputRadioButton
            Radio2.ID = "radioMod2"
            Radio2.Name = "modalita"
            Radio2.Value = "distribuiscivalore"
            Radio2.Attributes.Add("class", "floatLeft")
            Radio2.Attributes.Add("onchange", "DeActivateActionKeyList('windowmodificaprezziprodotto');DeActivateFunctionKeyList('toolwindowmodificaprezziprodotto');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificaprezziprodotto');")
            ' Checked only when the request already carries this mode, as after a re-post from the
            ' onchange handler.
            If If(Request("modmodprezzo"), "").Trim() = "distribuiscivalore" Then
                Radio2.Checked = True
            End If
            Cell.Controls.Add(Radio2)
            Dim RadioLabel2 As New Label
            If Language.ContainsKey("distribuiscivalore") Then
                RadioLabel2.Text = Language("distribuiscivalore")
            Else
                RadioLabel2.Text = "distribuiscivalore"
            End If
            Cell.Controls.Add(RadioLabel2)

            Dim Radio3 As New HtmlInputRadioButton
            Radio3.ID = "radioMod3"
            Radio3.Name = "modalita"
            Radio3.Value = "aggiungisconti"
            Radio3.Attributes.Add("class", "floatLeft")
            Radio3.Attributes.Add("onchange", "DeActivateActionKeyList('windowmodificaprezziprodotto');DeActivateFunctionKeyList('toolwindowmodificaprezziprodotto');AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowmodificaprezziprodotto');")
            ' Same rule as above for the discount mode.
            If If(Request("modmodprezzo"), "").Trim() = "aggiungisconti" Then
                Radio3.Checked = True
            End If
            Cell.Controls.Add(Radio3)
            Dim RadioLabel3 As New Label
            If Language.ContainsKey("aggiungisconti") Then
                RadioLabel3.Text = Language("aggiungisconti")
            Else
                RadioLabel3.Text = "aggiungisconti"
            End If
            Cell.Controls.Add(RadioLabel3)

            Row.Cells.Add(Cell)

            Tabella.Rows.Add(Row)

            Window.Controls.Add(Tabella)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Controlla i dati inseriti per la modifica dei prezzi del prodotto
    ''' </summary>
    ''' <returns>String (vuota se ok, altrimenti codice errore)</returns>
    Private Function ControllaDatiModificaPrezziProdotto() As String
        Try
            ' Each mode has its own required fields. For example, mode prezziprodotto with
            ' prodotto filled and prezzo blank returns at_prezzo, and prodotto blank returns
            ' at_prodotto before prezzo is looked at.
            Select Case If(Request("modmodprezzo"), "").Trim()
                Case "prezziprodotto"
                    If If(Request("prodotto"), "").Trim() = "" Then
                        Return ("at_prodotto")
                    End If
                    If If(Request("prezzo"), "").Trim() = "" Then
                        Return ("at_prezzo")
                    End If
                Case "distribuiscivalore"
                    If If(Request("valore"), "").Trim() = "" Then
                        Return ("at_valore")
                    End If
                    ' Here escludisoloval must be present, even though ModificaPrezziProdotto
                    ' would treat a blank value as True.
                    If If(Request("escludisoloval"), "").Trim() = "" Then
                        Return ("at_escludisoloval")
                    End If
                ' The discount mode has no required fields and falls through to the empty success
                ' result.
                Case "aggiungisconti"
                ' A blank mode is rejected here with at_modalita, although the header pre-selects
                ' prezziprodotto when the mode is blank.
                Case Else
                    Return ("at_modalita")
            End Select
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An unexpected exception is reported as an error code rather than propagated, so
            ' callers only ever see a string.
            Return ("er_ControllaDatiModificaPrezziProdotto")
        End Try
    End Function

    ''' <summary>
    ''' Modifica il prezzo di tutte le righe di fattura vendita che utilizzano un determinato prodotto,
    ''' impostandolo al prezzo passato
    ''' </summary>
    Private Sub ModificaPrezziProdotto()
        Try
            ' Dispatches on the same trimmed mode values the header radios post and
            ' ControllaDatiModificaPrezziProdotto validates.
            Select Case If(Request("modmodprezzo"), "").Trim()
                Case "prezziprodotto"
                    ' A blank price becomes 0. Commas are turned into dots before parsing, so
                    ' "12,50" and "12.50" both reach Decimal.Parse as "12.50"; a parse failure
                    ' goes to the catch and ends with er_modificaprezzi.
                    Dim Prezzo As Decimal = 0D
                    If If(Request("prezzo"), "").Trim() <> "" Then
                        Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)
                    End If

                    ' A False result is turned into an exception whose message carries the product
                    ' code, so the log shows which product failed.
                    If Not FunzioniFattureVendita.ModificaPrezziRigheFatturaVenditaDaProdotto(Request("chiavefattura"), Request("prodotto"), Prezzo) Then
                        Throw New Exception("er_ModificaPrezziRigheFatturaVenditaDaProdotto__Prodotto_" & Request("prodotto"))
                    End If
                Case "distribuiscivalore"
                    Dim Valore As Decimal = 0D
                    If If(Request("valore"), "").Trim() <> "" Then
                        Valore = Decimal.Parse(Request("valore").Replace(",", "."), FormatoDecimali)
                    End If
                    ' A blank flag defaults to True. Boolean.Parse accepts "true" or "false" in
                    ' any letter case; any other text throws and ends on the error path.
                    Dim EscludiSoloValori As Boolean = True
                    If If(Request("escludisoloval"), "").Trim() <> "" Then EscludiSoloValori = Boolean.Parse(Request("escludisoloval"))

                    ' The calculation mode defaults to DaListino. A posted integer is cast
                    ' straight to the enum, and CType accepts any integer value without checking
                    ' it is a defined member.
                    Dim ModCal As PWKernel.FunzioniFattureVendita.enumModCalDistribuisciVal = PWKernel.FunzioniFattureVendita.enumModCalDistribuisciVal.DaListino
                    If If(Request("modcalcolo"), "").Trim() <> "" Then ModCal = CType(CInt(Request("modcalcolo")), PWKernel.FunzioniFattureVendita.enumModCalDistribuisciVal)
                    ' The application mode defaults to Maggiorazione, with the same direct integer
                    ' cast.
                    Dim ModApp As PWKernel.FunzioniFattureVendita.enumModAppDistribuisciVal = PWKernel.FunzioniFattureVendita.enumModAppDistribuisciVal.Maggiorazione
                    If If(Request("modapplica"), "").Trim() <> "" Then ModApp = CType(CInt(Request("modapplica")), PWKernel.FunzioniFattureVendita.enumModAppDistribuisciVal)

                    If Not FunzioniFattureVendita.DistribuisciValoreSuRigheFatt(Request("chiavefattura"), Valore, EscludiSoloValori, ModCal, ModApp) Then
                        Throw New Exception("er_DistribuisciValoreSuRigheFatt")
                    End If

                ' The discount mode changes nothing here, yet still reaches the ok_modificaprezzi
                ' result below.
                Case "aggiungisconti"
                Case Else
                    Throw New Exception("at_modalita")
            End Select

            ' Only reached when the selected branch did not throw, so success and failure each
            ' lead to exactly one VaiSchedaFattura call.
            VaiSchedaFattura("ok_modificaprezzi")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_modificaprezzi")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Ricalcola i prezzi di listino sulla fattura passata
    ''' </summary>
    Private Sub RicalcolaPrezziListino()
        Try
            ' The flag is True only when the DISTINTABASEELOS parameter exists and parses as True;
            ' an unparsable value throws and ends with er_ricalcolaprezzilistino.
            Dim _DistintabaseMellalia As Boolean = False
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                _DistintabaseMellalia = True
            End If

            ' The invoice key is passed as the raw request string; a False result becomes an
            ' exception carrying that key for the log.
            If Not FunzioniFattureVendita.RicalcolaPrezziListinoFatturaVendita(Request("chiavefattura"), _DistintabaseMellalia, True) Then
                Throw New Exception("er_RicalcolaPrezziListinoFatturaVendita_" & Request("chiavefattura"))
            End If

            VaiSchedaFattura("ok_ricalcolaprezzilistino")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_ricalcolaprezzilistino")
        End Try
    End Sub

    ''' <summary>
    ''' Ricalcola il prezzo di listino per la riga fattura passata
    ''' </summary>
    Private Sub RicalcolaPrezziListinoRiga()
        Try
            ' Same DISTINTABASEELOS rule as the whole-invoice recalculation.
            Dim _DistintabaseMellalia As Boolean = False
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                _DistintabaseMellalia = True
            End If

            ' Works on one row identified by chiaveriga. Success and failure reuse the
            ' invoice-level ok_ and er_ result codes, so only the logged message tells the two
            ' routines apart.
            If Not FunzioniFattureVendita.RicalcolaPrezziListinoRigaFatturaVendita(Request("chiaveriga"), _DistintabaseMellalia, True, True) Then
                Throw New Exception("er_RicalcolaPrezziListinoRigaFatturaVendita_" & Request("chiaveriga"))
            End If

            VaiSchedaFattura("ok_ricalcolaprezzilistino")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_ricalcolaprezzilistino")
        End Try
    End Sub

#Region "Elimina / Aggiungi Righe Da Chiave DDT"
    ''' <summary>
    ''' Elimina le righe delle fatture con la chiave ddt passata
    ''' </summary>
    Private Sub EliminaRigheDaChiaveDDT()
        Try
            ' A single kernel call with no transaction opened here; its False result goes through
            ' the catch to er_eliminarighe.
            If Not FunzioniFattureVendita.EliminaRigheFatturaVenditaDaChiaveDDT(Request("chiavefattura"), Request("chiaveddt")) Then
                Throw New Exception("er_EliminaRigheFatturaVenditaDaChiaveDDT")
            Else
                VaiSchedaFattura("ok_eliminarighe")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_eliminarighe")
        End Try
    End Sub

    ''' <summary>
    ''' Aggiunge le righe delle fatture con la chiave ddt passata
    ''' </summary>
    Private Sub AggiungiRigheDaChiaveDDT()
        ' Two connections on the same company database: Connessione carries the transaction for
        ' the header read and the row insertion, while Connessione2 is opened without one and
        ' passed to the kernel call first.
        Dim Connessione As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Dim Connessione2 As New Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction()

            Connessione2.ConnectionString = Login.DBAziendaString
            Connessione2.Open()

            ' The invoice header is read inside the transaction; a Chiave of 0 or less means it
            ' was not found, which aborts before any row is added.
            Dim Testata As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Connessione, Transazione, Request("chiavefattura"))
            If Testata.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
            End If

            Dim _DistintabaseMellalia As Boolean = False
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                _DistintabaseMellalia = True
            End If
            ' The header's original holder and billing customer are passed along, and the
            ' DISTINTABASEELOS flag is supplied for two parameters.
            If Not FunzioniFattureVendita.AggiungiRigheFatturaVenditaDaChiaveDDT(Connessione2, Connessione, Transazione, Request("chiavefattura"), Request("chiaveddt"), Testata.IntestatarioOriginale, Testata.ClienteFatturazione, _DistintabaseMellalia, _DistintabaseMellalia, True, "") Then
                Throw New Exception("er_AggiungiRigheFatturaVenditaDaChiaveDDT")
            Else
                ' Commit happens only after the kernel call succeeds, and both connections are
                ' closed before navigating to the invoice.
                Transazione.Commit()

                Connessione.Close()
                Connessione2.Close()

                VaiSchedaFattura("ok_aggiungirighe")
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Transazione is Nothing if opening the first connection or beginning the transaction
            ' failed, so rollback is attempted only once a transaction exists.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            VaiSchedaFattura("er_aggiungirighe")
        Finally
            ' Closes whatever the success path did not close, including after a failure part way
            ' through.
            If Connessione.State <> Data.ConnectionState.Closed Then Connessione.Close()
            If Connessione2.State <> Data.ConnectionState.Closed Then Connessione2.Close()
        End Try
    End Sub
#End Region

#Region "Inserisci Riga"
    ''' <summary>
    ''' Controlla i dati inseriti della riga fattura, nelle window inserisci o modifica.
    ''' </summary>
    Private Function ControllaDatiInserisciRiga() As String
        ' The connection is opened before the first check and closed in Finally, so the early
        ' Return statements leave nothing open.
        Dim Connessione As New Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' TipoOperazioneNumber serves only as a scratch target for the Integer.TryParse checks
            ' below.
            Dim TipoOperazioneNumber As Integer = 0
            ' A product code is required for every row type, and unlike most checks here it is not
            ' trimmed.
            If If(Request("prodotto"), "") = "" Then Return "at_vuotoprodotto"
            ' Product rows and future-sales-forecast rows need a quantity.
            If If(Request("tiporiga"), "") = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse If(Request("tiporiga"), "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.PrevisioneFuturaVendita Then
                If If(Request("quantita"), "").Trim() = "" Then Return "at_vuotoquantita"
                ' A delivery date is validated only if it parses as a positive integer. A value
                ' such as "abc" or "0" skips the date check entirely, while a positive number must
                ' also pass Utility.IsDate.
                If If(Request("dataconsegna"), "").Trim() <> "" AndAlso Integer.TryParse(If(Request("dataconsegna"), "").Trim(), TipoOperazioneNumber) AndAlso TipoOperazioneNumber > 0 Then
                    If Not Utility.IsDate(If(Request("dataconsegna"), "").Trim()) Then
                        Return "at_dataconsegna"
                    End If
                End If
            End If
            ' The reference date follows the same positive-integer-then-IsDate rule for all row
            ' types.
            If If(Request("datariferimenti"), "").Trim() <> "" AndAlso Integer.TryParse(If(Request("datariferimenti"), "").Trim(), TipoOperazioneNumber) AndAlso TipoOperazioneNumber > 0 Then
                If Not Utility.IsDate(If(Request("datariferimenti"), "").Trim()) Then
                    Return "at_datariferimenti"
                End If
            End If
            ' Every row type except a plain description row needs a non-zero price and a VAT code.
            If If(Request("tiporiga"), "").Trim() <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrizione Then
                ' Decimal.Parse uses the current culture here. Non-numeric text throws and is
                ' reported as er_ControllaDatiModificaRigaFattura rather than at_vuotoprezzo.
                If If(Request("prezzo"), "").Trim() = "" OrElse (If(Request("prezzo"), "").Trim() <> "" AndAlso Decimal.Parse(If(Request("prezzo"), "").Trim()) = 0) Then Return "at_vuotoprezzo"
                If If(Request("iva"), "").Trim() = "" Then Return "at_vuotoiva"

                Dim ControlloCentroCosto As Boolean = True

                ' The posted causale is used only when no valid invoice key is given; a positive
                ' chiavefattura replaces it with the causale from the invoice header.
                Dim _Causale As String = If(Request("causale"), "").Trim()
                Dim _ChiaveFattura As Integer = 0
                If Integer.TryParse(Request("chiavefattura"), _ChiaveFattura) AndAlso _ChiaveFattura > 0 Then
                    Dim Testata As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Connessione, _ChiaveFattura)
                    If Testata.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" & _ChiaveFattura)
                    End If
                    _Causale = If(Testata.Causale, "").Trim()
                End If

                If If(_Causale, "").Trim <> "" Then
                    Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(Connessione, If(_Causale, "").Trim)
                    If If(Causale.Codice, "").Trim() = "" Then
                        Throw New Exception("er_RecuperaCausaleVendita_" & If(_Causale, "").Trim)
                    End If
                    ' A causale with InvertiImportoImposta set turns off the cost-centre
                    ' requirement below; a causale code that cannot be loaded is treated as an
                    ' error.
                    ControlloCentroCosto = Not Causale.InvertiImportoImposta
                End If

                ' Cost centre and cost item are required only when ABILITAVOCE_CENTRODICOSTO is
                ' True and the causale has not disabled the check.
                If ControlloCentroCosto AndAlso ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then
                    If If(Request("centrodicosto"), "").Trim() = "" Then Return "at_centrodicosto"
                    If If(Request("vocedicosto"), "").Trim() = "" Then Return "at_vocedicosto"
                End If
                ' The standard account requirement depends only on ABILITACONTOSTANDARD, not on
                ' the causale.
                If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
                    If If(Request("contostandard"), "").Trim() = "" Then Return "at_contostandard"
                End If
            End If
            ' Product rows also need a warehouse.
            If If(Request("tiporiga"), "").Trim() = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                If If(Request("magazzino"), "") = "" Then Return "at_vuotomagazzino"
                ' With CONTROLLAPRODUZIONE on, a product must have at least one supply entry. Only
                ' the first entry is examined, and if it is not a purchase the product must have
                ' bill-of-materials children as of today, looked up with quantity 1.
                If ListaParametri.ContainsKey("CONTROLLAPRODUZIONE") AndAlso Boolean.Parse(ListaParametri("CONTROLLAPRODUZIONE")) Then
                    Dim Approvigionamenti As ArrayList = FunzioniProdotti.RecuperaApprovigionamentiProdotto(Connessione, Request("prodotto"))
                    If Approvigionamenti Is Nothing OrElse Approvigionamenti.Count = 0 Then
                        Return "at_mancaapprovigionamentoprodotto"
                    Else
                        Dim ApprovigionamentoProdotto As PWKernel.FunzioniProdotti.ApprovigionamentoProdotto = DirectCast(Approvigionamenti(0), PWKernel.FunzioniProdotti.ApprovigionamentoProdotto)
                        If ApprovigionamentoProdotto.TipoApprovigionamento <> PWKernel.FunzioniProdotti.enumTipoApprovigionamento.Acquisto Then
                            Dim FunzioniDistintaBase As New PWKernel.FunzioniDistintaBase(Login)
                            Dim Figli As ArrayList = FunzioniDistintaBase.RecuperaFigli(Connessione, Request("prodotto"), Date.Now.ToString("yyyyMMdd"), "", 1D, False)
                            If Figli Is Nothing OrElse Figli.Count = 0 Then
                                Return "at_mancadistinta"
                            End If
                        End If
                    End If
                End If

                ' The sales unit check runs only when UTILIZZAUMVENDITA is non-blank and True; the
                ' blank test avoids Boolean.Parse throwing on an empty value. An umvend of "0"
                ' counts as missing.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) Then
                    If If(Request("umvend"), "") = "" OrElse Request("umvend") = "0" Then
                        Return "at_umvendita"
                    End If
                End If
            End If

            Connessione.Close()
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaRigaFattura"
        Finally
            If Connessione.State <> Data.ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla se il codice prodotto inserito è obsoleto
    ''' </summary>
    Private Function ControllaDatiObsolescenzaProdotto() As String
        Try
            ' A blank tiporiga is treated as a product row; a non-numeric value makes CInt throw,
            ' which returns er_ControllaDatiObsolescenzaProdotto.
            Dim TipoRigaInt As TelnoVan.TelnoVan.TipoRigaCicloAttivo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto

            If If(Request("tiporiga"), "").Trim() <> "" Then
                TipoRigaInt = CType(CInt(Request("tiporiga")), TelnoVan.TelnoVan.TipoRigaCicloAttivo)
            End If

            ' The check is skipped when prodotto equals prodottoobsoleto. That is what the No
            ' action of GeneraWindowProdottoObsoleto posts, so a product the user chose to keep is
            ' not flagged again.
            If If(Request("prodotto"), "").Trim() <> "" AndAlso TipoRigaInt = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso If(Request("prodotto"), "").Trim() <> If(Request("prodottoobsoleto"), "").Trim() Then
                Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(Request("prodotto"), False, False)
                If If(Prodotto.Codice, "").Trim() = "" Then
                    Throw New Exception("er_PrelevaProdotto_" & Request("prodotto"))
                End If
                ' Today's date as year-month-day digits is compared as a string with
                ' DataObsolescenza, so an obsolete product is flagged from its obsolescence date
                ' onward, that date included.
                If Prodotto.Obsoleto AndAlso Date.Now.ToString("yyyMMdd") >= Prodotto.DataObsolescenza Then
                    Return "at_prodottoobsoleto"
                End If
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiObsolescenzaProdotto"
        End Try
    End Function

    ''' <summary>
    ''' Genera la window che avvisa della presenza del prodotto obsoleto
    ''' </summary>
    Private Sub GeneraWindowProdottoObsoleto()
        Dim Connessione As New Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            ' The replacement is looked up for today's date; a blank result means no replacement
            ' is available.
            Dim Prodotto As String = FunzioniProdotti.RecuperaProdottoSostitutivo(Connessione, Request("prodotto"), Date.Now.ToString("yyyyMMdd"))
            If If(Prodotto, "").Trim() <> "" Then
                Dim ProdottoObj As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(Connessione, Prodotto, False, False)
                If If(ProdottoObj.Codice, "").Trim() = "" Then
                    ' A replacement code whose product cannot be loaded goes to the catch, where
                    ' it is only logged and no window is shown.
                    Throw New Exception("")
                End If
                Dim Window As New WebWindow.QuestionWindow(Login, "windowprodobsoleto")
                Window.Width = 500
                Window.Height = 100
                If Language.ContainsKey("prodottoobsoleto") Then
                    Window.Title = Language("prodottoobsoleto")
                Else
                    Window.Title = "prodottoobsoleto"
                End If
                If Language.ContainsKey("prodottosostitutivo") Then
                    Window.Message &= Language("prodottosostitutivo").Replace("%PRODOTTO%", ProdottoObj.Codice & " - " & ProdottoObj.Descrizione)
                Else
                    Window.Message &= "prodottosostitutivo " & ProdottoObj.Codice & " - " & ProdottoObj.Descrizione
                End If
                ' All posted form fields except prodotto and prodottoobsoleto are carried over,
                ' each passed through Utility.ValidateString, so the re-post keeps the rest of the
                ' row data.
                Dim Url As String = ""
                For Each Chiave As String In Request.Form.AllKeys
                    If If(Chiave, "").Trim() <> "prodotto" AndAlso If(Chiave, "").Trim() <> "prodottoobsoleto" Then
                        Url &= "&" & Chiave & "=" & Utility.ValidateString(If(Request(Chiave), ""), TelnoVan.TelnoVan.MatchType.Url)
                    End If
                Next
                ' Yes re-posts the row with the replacement as prodotto and no prodottoobsoleto,
                ' so the replacement itself goes through the obsolescence check.
                Window.ActionOnYes = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url & "&prodotto=" & System.Web.HttpUtility.UrlEncode(Prodotto)) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowrigafattura');"
                ' No re-posts with the entered product in both prodotto and prodottoobsoleto,
                ' which makes ControllaDatiObsolescenzaProdotto skip it on the next pass.
                Window.ActionOnNo = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url & "&prodotto=" & System.Web.HttpUtility.UrlEncode(If(Request("prodotto"), "")) & "&prodottoobsoleto=" & System.Web.HttpUtility.UrlEncode(If(Request("prodotto"), ""))) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowrigafattura');"
                Me.Controls.Add(Window)
            Else
                Dim Url As String = ""
                For Each Chiave As String In Request.Form.AllKeys
                    ' prodotto and prodottoobsoleto are appended below, both with the product as
                    ' entered, because there is no replacement to offer.
                    If If(Chiave, "").Trim() <> "prodotto" AndAlso If(Chiave, "").Trim() <> "prodottoobsoleto" Then Url &= "&" & Chiave & "=" & Utility.ValidateString(If(Request(Chiave), ""), TelnoVan.TelnoVan.MatchType.Url)
                Next
                ' With no replacement, a plain window shows the at_prodottoobsoleto message, and
                ' its action re-posts the row so it can proceed with the entered product.
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_prodottoobsoleto", Request, "", "", "", "", "", "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(Url & "&prodotto=" & System.Web.HttpUtility.UrlEncode(If(Request("prodotto"), "")) & "&prodottoobsoleto=" & System.Web.HttpUtility.UrlEncode(If(Request("prodotto"), ""))) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowrigafattura');"))
            End If
            ' Closed here on success; Finally covers the exception path.
            Connessione.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connessione.State <> Data.ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub
#End Region

End Class
