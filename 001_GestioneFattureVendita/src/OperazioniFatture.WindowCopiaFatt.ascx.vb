' Builds the body of the window that copies an existing sales invoice. It resolves the new
' document's number, date, causale, currency, payment mode and discount, the holder, billing and
' shipping clients with their contacts and addresses, and the invoice references, then renders
' them as search popups and inputs. Each value is taken first from the request, then from the
' original invoice header, then from causale or holder defaults, and each code is checked in the
' database; a failed check throws an exception whose message starts with er_. Changing key fields
' fires an AJAX request that posts every current field and rebuilds the window, with cambiocausale
' or cambiomodpag marking when the payment mode must be recalculated. The confirm button posts the
' same fields with confermato=true.
Imports System.Data
Imports System.Math
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports System.Security.Cryptography
Imports Siberix.ReportWriter
Imports PWNamespace
Imports TelnoVan.Extensions
Imports TelnoVan

Imports PWKernel
Imports PWKernel.FunzioniElementi

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Renders the copy form into Window. The original invoice is read from the chiavefattura
    ''' request key. NumeroFattura, DataFattura and ObjCausale are posted back as oldnumerofattura,
    ''' olddatafattura and oldcausale, and ObjCausale also supplies the payment default and the
    ''' rules for references. The method runs on the first opening and again on every AJAX reload.
    ''' Because of that, each default below must give way to a value the client has already posted.
    ''' </summary>
    Private Sub GeneraWindowCopiaFatt_Tabella(ByRef DBData As OdbcConnection, ByRef Window As WebWindow.WebWindow, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal BloccaDataFattura As Boolean, ByVal ObjCausale As FunzioniAnagrafiche.CausaleVendita, ByVal listConfNumDoc As ArrayList)
        Try
            'Inserisco in una variabile la fattura di riferimento 
            Dim TestataFattura As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, CType(Request("chiavefattura"), Integer))
            ' The header is read by the numeric chiavefattura key. A non-numeric key fails in
            ' CType, and a missing invoice gives Chiave <= 0. Both cases end in the catch block,
            ' so nothing is rendered.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_objFattOri_" & Request("chiavefattura"))

            'Verifico se la causale impostata sia attiva o meno
            Dim NewObjCausale As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, TestataFattura.Causale)
            ' NewObjCausale is the causale of the original invoice, not the one passed in. Later
            ' it only serves to tell whether the causale type has changed, which makes the
            ' original invoice the default reference. An empty Codice means the lookup found
            ' nothing.
            If NewObjCausale.Codice.IsEmpty() Then Throw New Exception("er_RecuperaCausaleVendita_" & TestataFattura.Causale)


            ' Holder code precedence: a non-empty intestatario from the request, which is the
            ' client's current choice on reload, wins over the original invoice's
            ' IntestatarioOriginale. If both are empty the holder stays blank and no lookup is
            ' made. The billing and shipping clients below follow the same pattern.
            Dim CodIntestatario As String = ""
            'Carico ora l'intestatario di riferimento
            If (Request("intestatario") & "").Trim() <> "" Then
                CodIntestatario = Request("intestatario")
            ElseIf (TestataFattura.IntestatarioOriginale & "").Trim() <> "" Then
                CodIntestatario = TestataFattura.IntestatarioOriginale
            End If

            Dim objIntestatario As New FunzioniElementi.AnagraficaElementi()
            ' Verifico se sia presente o meno un cliente di riferimento
            If (CodIntestatario & "").Trim() <> "" Then
                ' The lookup loads the chosen holder and validates it: an empty Codice in the
                ' result means the code does not exist, and the window is aborted. When no code
                ' was resolved, objIntestatario stays a new empty instance.
                objIntestatario = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (CodIntestatario & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.None, True, False, False, False, False)
                If (objIntestatario.Codice & "").Trim() = "" Then Throw New Exception("er_codIntstatario_" & (CodIntestatario & "").Trim())
            End If

            'Carico ora il cliente di fatturazione 
            Dim CodClienteFatt As String = ""
            ' The billing client uses the same precedence as the holder: the posted cliefatt
            ' first, then the invoice's ClienteFatturazione. An unknown code raises
            ' er_codClieFatt_.
            If (Request("cliefatt") & "").Trim() <> "" Then
                CodClienteFatt = Request("cliefatt")
            ElseIf (TestataFattura.ClienteFatturazione & "").Trim() <> "" Then
                CodClienteFatt = TestataFattura.ClienteFatturazione
            End If

            Dim objClieFatt As New FunzioniElementi.AnagraficaElementi()
            ' Verifico se sia presente o meno un cliente di fatturazione
            If (CodClienteFatt & "").Trim() <> "" Then
                objClieFatt = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (CodClienteFatt & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.None, True, False, False, False, False)
                If (objClieFatt.Codice & "").Trim() = "" Then Throw New Exception("er_codClieFatt_" & (CodClienteFatt & "").Trim())
            End If

            Dim CodClienteSped As String = ""

            If (Request("rifcliesped") & "").Trim() <> "" Then
                CodClienteSped = Request("rifcliesped")
            ElseIf (TestataFattura.RifClieSped & "").Trim() <> "" Then
                ' RifClieSped on the invoice can hold several codes separated by commas, and only
                ' the first becomes the default shipping client; for example "C1,C2" gives "C1".
                CodClienteSped = TestataFattura.RifClieSped.Split(",")(0)
            End If

            Dim objClieSped As New FunzioniElementi.AnagraficaElementi()
            ' Verifico se sia presente o meno un cliente di Spedizione
            If (CodClienteSped & "").Trim() <> "" Then
                objClieSped = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (CodClienteSped & "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.None, True, False, False, False, False)
                ' An unknown shipping code aborts the window with er_ClieSped_, just as for the
                ' other two parties.
                If (objClieSped.Codice & "").Trim() = "" Then Throw New Exception("er_ClieSped_" & (CodClienteSped & "").Trim())
            End If

            ' Carico la modalità di pagamento
            Dim CodModoPagamento As String = (Request("modalitapagamento") & "").Trim()
            ' The payment code starts from the posted modalitapagamento, otherwise the original
            ' invoice's ModalitaPagamento. CodModoPagamento_Context keeps the raw posted code so
            ' that the discount logic can later tell whether the causale step replaced it.
            If (Request("modalitapagamento") & "").Trim() <> "" Then
                CodModoPagamento = Request("modalitapagamento")
            ElseIf (TestataFattura.ModalitaPagamento & "").Trim() <> "" Then
                CodModoPagamento = TestataFattura.ModalitaPagamento
            End If

            ' Inizializzo la modalità di pagamento pagamento
            Dim objModalitaPagamento As New PWKernel.FunzioniModalitaPagamento.ModalitaPagamento()

            ' Prevedo che la modalità di calcolo pagamento sarà fatta sempre per codice
            Dim CodModoPagamento_Context As String = (Request("modalitapagamento") & "").Trim()

            ' Procedura di caricamento della modalità di pagamento
            If (Request("cambiomodpag") & "").Trim() = "true" Then
            ElseIf (Request("cambiocausale") & "").Trim() = "true" Then
                ' This branch runs when the client has just changed the causale
                ' (cambiocausale=true). The causale's ModPagDef overrides the current payment
                ' code; failing that, the holder's financial payment mode is used when those
                ' attributes exist (Codice > 0). If neither applies, the posted or invoice code is
                ' kept. When cambiomodpag is true instead, the empty branch above leaves the
                ' user's choice untouched.
                If (ObjCausale.Codice & "").Trim() <> "" AndAlso (ObjCausale.ModPagDef & "").Trim() <> "" Then
                    CodModoPagamento = (ObjCausale.ModPagDef & "").Trim()
                ElseIf objIntestatario.AttributiFinanziari.Codice > 0 AndAlso (objIntestatario.AttributiFinanziari.ModalitaPagamento & "").Trim() <> "" Then
                    CodModoPagamento = objIntestatario.AttributiFinanziari.ModalitaPagamento
                End If
            Else
                ' On an ordinary opening or reload, defaults apply only when neither the request
                ' nor the original invoice gave a payment code. The order is the same as above:
                ' the causale's default first, then the holder's.
                If CodModoPagamento = "" Then
                    If (ObjCausale.Codice & "").Trim() <> "" AndAlso (ObjCausale.ModPagDef & "").Trim() <> "" Then
                        CodModoPagamento = (ObjCausale.ModPagDef & "").Trim()
                    ElseIf objIntestatario.AttributiFinanziari.Codice > 0 AndAlso (objIntestatario.AttributiFinanziari.ModalitaPagamento & "").Trim() <> "" Then
                        CodModoPagamento = objIntestatario.AttributiFinanziari.ModalitaPagamento
                    End If
                End If
            End If

            ' A resolved code must exist among the payment modes; otherwise the window is aborted
            ' with er_RecuperaModalitaPagamento_. With no code at all, objModalitaPagamento stays
            ' empty and the discount falls back to zero.
            If (CodModoPagamento & "").Trim() <> "" Then
                objModalitaPagamento = PWKernel.FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBData, (CodModoPagamento & "").Trim(), False)
                If (objModalitaPagamento.Codice & "").Trim() = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & (CodModoPagamento & "").Trim())
            End If


            ' The number field is generated into its own cell from the numbering configuration,
            ' and that cell sits beside the number label in the first row. NumeroDocumento, as it
            ' stands after the call, is what the reload URL sends as numerofattura. A False return
            ' aborts the window.
            Dim TabellaNumeroFattura As New TableCell
            Dim NumeroDocumento As String = ""

            If Not FunzioniPegasoWeb.generaHTMLConfCodice(TabellaNumeroFattura, listConfNumDoc, NumeroFattura, "", ClientID, NumeroDocumento, "", Nothing) Then
                Throw New Exception("er_generaHTMLConfCodice")
            End If

            ' One variable is reused for every search popup below. Each instance is configured and
            ' added to its cell before the next New, so reassigning the variable does not affect
            ' controls already placed.
            Dim RicercaCausale As PopUpRicerca.PopupRicerca

            ' The header part is built before the parameters and the table. If a later step
            ' throws, the catch block does not undo what this call produced.
            GeneraWindowCopiaFatt_Tabella_Intestazione(Window)

            ' Parametri is the query string used by every reload and by the confirm button. The
            ' server-side part is fixed here, with app, page and azione escaped. The previous
            ' number, date and causale are carried along so the next request still knows the
            ' starting values.
            Dim Parametri As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            Parametri &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            Parametri &= "&azione=" & Uri.EscapeDataString(Request("azione") & "")
            Parametri &= "&numerofattura=" & NumeroDocumento
            Parametri &= "&oldnumerofattura=" & NumeroFattura
            Parametri &= "&olddatafattura=" & DataFattura
            Parametri &= "&oldcausale=" & ObjCausale.Codice
            ' From here on, each fragment closes the JavaScript string literal it will be embedded
            ' in, reads a field with $() when the event fires, and reopens the literal. The posted
            ' values are therefore the ones on screen at that moment. The date is rebuilt with the
            ' year padded to 4 digits and the month and day padded to 2; for example, month 3 and
            ' day 7 become 03 and 07.
            Parametri &= "&datafattura=' + PadLeftNumber($('" & ClientID & "_SelDataFattura_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataFattura_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataFattura_Giorno').value, 2) +'"
            ' Each element id is ClientID, plus the ID given to the matching control below, plus
            ' _Hidden for popups. Renaming a control without changing its fragment here would
            ' break the value posted on reload.
            Parametri &= "&intestatario='+ encodeURIComponent($('" & ClientID & "_RicercaIntestatario_Hidden').value)+'"
            Parametri &= "&contattorifintestatario='+ encodeURIComponent($('" & ClientID & "_RicercaContattoRifIntestatario_Hidden').value)+'"
            Parametri &= "&indirizzointestatario='+ encodeURIComponent($('" & ClientID & "_RicercaIndirizzoIntestatario_Hidden').value)+'"
            Parametri &= "&cliefatt='+ encodeURIComponent($('" & ClientID & "_RicercaClieFatt_Hidden').value)+'"
            Parametri &= "&contattoriffatturazione='+ encodeURIComponent($('" & ClientID & "_RicercaContattoRifFatturazione_Hidden').value)+'"
            Parametri &= "&indirizzocliefatt='+ encodeURIComponent($('" & ClientID & "_RicercaIndirizzoClieFatt_Hidden').value)+'"
            Parametri &= "&rifcliesped='+ encodeURIComponent($('" & ClientID & "_RicercaRifClieSped_Hidden').value)+'"
            Parametri &= "&indirizzocliesped='+ encodeURIComponent($('" & ClientID & "_RicercaIndirizzoClieSped_Hidden').value)+'"
            Parametri &= "&contattorifspedizione='+ encodeURIComponent($('" & ClientID & "_RicercaContattoRifSpedizione_Hidden').value)+'"
            Parametri &= "&causale='+ encodeURIComponent($('" & ClientID & "_RicercaCausale_Hidden').value)+'"
            Parametri &= "&valuta='+encodeURIComponent($('" & ClientID & "_RicercaValuta_Hidden').value)+'"
            Parametri &= "&modalitapagamento='+ encodeURIComponent($('" & ClientID & "_RicercaModalitaPagamento_Hidden').value)+'"
            Parametri &= "&scontopagamento='+ encodeURIComponent($('" & ClientID & "_TextScontoPagamento').value)+'"
            Parametri &= "&tiposcontopagamento='+ encodeURIComponent($('" & ClientID & "_DropTipoScontoPagamento').value)+'"
            ' The references field exists only when the causale is not FatturaItaliaOnCloud. This
            ' mirrors the condition that renders the field further down, so the script never reads
            ' an element that is not on the page.
            If Not ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.FatturaItaliaOnCloud Then
                Parametri &= "&riferimentifatture='+ encodeURIComponent($('" & ClientID & "_RicercaRiferimentiFatture_Hidden').value)+'"
            End If
            GeneraUrl(Parametri, True, False, True)

            ' container2 is encoded because it is placed inside single-quoted JavaScript strings
            ' in every onchange and onclick handler built below.
            Dim ContenitoreRisposta As String = HttpUtility.JavaScriptStringEncode(Request("container2") & "")

            Dim txtCostanti As New TextBox
            Dim SelectData As SelezionaData.SelezionaData = Nothing

            Dim TestoTabella As New TableRow
            Dim ColTestoTabella As New TableCell

            Dim TableTestata = New Table()
            TableTestata.CssClass = "PadTable"
            TableTestata.Width = Unit.Percentage(100)

            Dim ContenitoreDati As New TableRow

            Dim ColContenitoreDati As TableCell

            ColContenitoreDati = New TableCell()
            ColContenitoreDati.CssClass = "PadCell"


            ' Tabella is laid out in four columns: label, value, label, value. Spacer rows and the
            ' confirm row span all four, and address rows use a label plus a value cell spanning
            ' three columns.
            Dim Tabella As Table = New Table()
            Tabella.ID = "TabellaCopia"
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 1
            Tabella.CellSpacing = 0

            Dim rows As Integer = 0
            Dim columns As Integer = 0

            Dim personale As Boolean = False

            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.CssClass = "BlueCell"
            ' Labels come from the Language dictionary when the key exists; otherwise the key
            ' itself is shown. Every label in the table follows this pattern.
            If Language.ContainsKey("numerofattura") Then
                ColTestoTabella.Text = Language("numerofattura")
            Else
                ColTestoTabella.Text = "numerofattura"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            TestoTabella.Cells.Add(TabellaNumeroFattura)


            ColTestoTabella = New TableCell

            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("datafattura") Then
                ColTestoTabella.Text = Language("datafattura")
            Else
                ColTestoTabella.Text = "datafattura"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)


            ColTestoTabella = New TableCell


            ' The script in Parametri reads elements named ClientID_SelDataFattura_Anno, _Mese and
            ' _Giorno, so this ID and that fragment must stay in step. Parse receives the
            ' DataFattura integer passed in, not the date of the original invoice.
            SelectData = New SelezionaData.SelezionaData(Login, "SelDataFattura", ClientID & "_Container5", False)
            SelectData.Width = Unit.Percentage(30)
            SelectData.HighLight = True
            SelectData.Parse(DataFattura)
            ' BloccaDataFattura disables the picker, so the date passed in cannot be changed from
            ' this window.
            If BloccaDataFattura Then SelectData.Enable = False
            ' Changing the year reloads the window with the current fields. As in every handler
            ' here, the window's action and function key lists are deactivated first.
            SelectData.OnChangeYear = "DeActivateActionKeyList('windowcopia');DeActivateFunctionKeyList('toolwindowcopia');AjaxExecute('" & Parametri & "','" & ContenitoreRisposta & "','POST','windowcopia');"

            ColTestoTabella.Controls.Add(SelectData)
            TestoTabella.Cells.Add(ColTestoTabella)


            Tabella.Rows.Add(TestoTabella)

            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("causale") Then
                ColTestoTabella.Text = Language("causale")
            Else
                ColTestoTabella.Text = "causale"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)


            ColTestoTabella = New TableCell

            ' Causale search over an_causaliven. The filter hides causali whose TIPOCAUSALE is P,
            ' T or O. A posted causale is shown; otherwise the popup starts empty.
            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaCausale", "an_causaliven", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaCausale.Width = Unit.Percentage(90)
            RicercaCausale.Filter = "TIPOCAUSALE NOT IN('P','T','O')"
            RicercaCausale.HighLight = True
            If (Request("causale") & "").Trim() <> "" Then
                RicercaCausale.Value = Request("causale")
            End If
            ' Changing the causale reloads with cambiocausale=true. On that request, the payment
            ' mode block at the top replaces the posted payment code with the causale or holder
            ' default.
            RicercaCausale.OnChangeValue = "DeActivateActionKeyList('windowcopia');DeActivateFunctionKeyList('toolwindowcopia');AjaxExecute('" & Parametri & "&cambiocausale=true','" & ContenitoreRisposta & "','POST','windowcopia');"
            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)


            ColTestoTabella = New TableCell

            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("valuta") Then
                ColTestoTabella.Text = Language("valuta")
            Else
                ColTestoTabella.Text = "valuta"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell

            ' Currency search on an_nazioni using CODICEVALUTA and NOMEVALUTA, with FiltraDitta
            ' and FiltraStato switched off. It has no OnChangeValue, so picking a currency
            ' triggers no reload; the value simply travels with the next reload or confirm.
            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaValuta", "an_nazioni", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaCausale.Width = Unit.Percentage(90)
            RicercaCausale.HighLight = True
            RicercaCausale.FiltraDitta = False
            RicercaCausale.FiltraStato = False
            RicercaCausale.CodeField = "CODICEVALUTA"
            RicercaCausale.DescriptionField = "NOMEVALUTA"
            ' The posted currency comes first, then the original invoice's Valuta.
            If (Request("valuta") & "").Trim() <> "" Then
                RicercaCausale.Value = Request("valuta")
            ElseIf (TestataFattura.Valuta & "").Trim() <> "" Then
                RicercaCausale.Value = TestataFattura.Valuta
            End If

            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)
            Tabella.Rows.Add(TestoTabella)


            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("modalitapagamento") Then
                ColTestoTabella.Text = Language("modalitapagamento")
            Else
                ColTestoTabella.Text = "modalitapagamento"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)


            ColTestoTabella = New TableCell

            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaModalitaPagamento", "an_modpag", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            RicercaCausale.Width = Unit.Percentage(90)
            RicercaCausale.HighLight = True
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "DESCRIZIONE"
            ' The popup shows the resolved code, so after a causale change it displays the new
            ' default rather than what the user had picked.
            RicercaCausale.Value = CodModoPagamento
            ' Changing the payment mode reloads with cambiomodpag=true. On that request the
            ' payment block keeps the chosen code, and the discount and its type are reloaded from
            ' the new mode.
            RicercaCausale.OnChangeValue = "DeActivateActionKeyList('windowcopia');DeActivateFunctionKeyList('toolwindowcopia');AjaxExecute('" & Parametri & "&cambiomodpag=true','" & ContenitoreRisposta & "','POST','windowcopia');"
            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)


            ColTestoTabella = New TableCell
            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("scontopagamento") Then
                ColTestoTabella.Text = Language("scontopagamento")
            Else
                ColTestoTabella.Text = "scontopagamento"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell
            txtCostanti = New TextBox
            txtCostanti.Width = Unit.Pixel(60)
            txtCostanti.ID = "TextScontoPagamento"
            txtCostanti.CssClass = "InputWhiteRight"
            txtCostanti.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            ' The discount starts at zero with type Imponibile. The three cases below decide which
            ' source wins.
            Dim ScontoPagamento As Decimal = 0
            Dim TipoSconto As FunzioniModalitaPagamento.tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.Imponibile

            ' Case 1: the user has just picked a non-empty payment mode, so that mode's Sconto and
            ' tipoSconto replace whatever was typed.
            If (Request("modalitapagamento") & "").Trim() <> "" AndAlso (Request("cambiomodpag") & "").Trim() = "true" Then
                ScontoPagamento = objModalitaPagamento.Sconto
                TipoSconto = objModalitaPagamento.tipoSconto
            ElseIf CodModoPagamento <> CodModoPagamento_Context AndAlso (CodModoPagamento & "").Trim() <> "" AndAlso (CodModoPagamento_Context & "").Trim() <> "" Then

                ' Reimposto lo sconto pagamento impostato dalla modalità, perchè diversa da quella precendente
                If (objModalitaPagamento.Codice & "").Trim() <> "" Then
                    ' Case 2: the resolved code differs from the posted one and both are set,
                    ' which happens when a causale change replaced the mode. The new mode's
                    ' discount and type are applied; for example, posted mode A with causale
                    ' default B gives B's Sconto.
                    ScontoPagamento = objModalitaPagamento.Sconto
                    TipoSconto = objModalitaPagamento.tipoSconto
                Else
                    If (Request("scontopagamento") & "").Trim() <> "" Then
                        ' CType to Decimal throws on text that is not a number, and that aborts
                        ' the window through the catch block.
                        ScontoPagamento = CType(Request("scontopagamento"), Decimal)
                    End If
                End If
            Else
                ' Case 3: a discount typed by the user wins; otherwise the resolved mode's
                ' discount and type are used. On a first opening with no posted values, this means
                ' the discount comes from the original invoice's payment mode. The posted discount
                ' type is applied separately, after the drop-down is created.
                If (Request("scontopagamento") & "").Trim() <> "" Then
                    ScontoPagamento = CType(Request("scontopagamento"), Decimal)
                ElseIf CodModoPagamento <> "" Then
                    If (objModalitaPagamento.Codice & "").Trim() <> "" Then
                        ScontoPagamento = objModalitaPagamento.Sconto
                        TipoSconto = objModalitaPagamento.tipoSconto
                    End If
                End If
            End If
            ' Math.Round on a Decimal rounds half to even, so 2.345 shows as 2.34 and 2.355 as
            ' 2.36. The implicit conversion to text follows the current culture's decimal
            ' separator.
            txtCostanti.Text = Math.Round(ScontoPagamento, 2)
            ColTestoTabella.Controls.Add(txtCostanti)

            Dim labelText = New Label()
            labelText.Text = "&nbsp;"

            If Language.ContainsKey("tipo") Then
                labelText.Text &= Language("tipo")
            Else
                labelText.Text &= "tipo"
            End If
            labelText.Text &= "&nbsp;"
            ColTestoTabella.Controls.Add(labelText)

            Dim dropDefTasse As New DropDownList
            dropDefTasse.Width = Unit.Percentage(20)
            dropDefTasse.ID = "DropTipoScontoPagamento"
            dropDefTasse.CssClass = "InputWhite"
            ' Item values 0, 1 and 2 are the discount types offered, and the label texts come from
            ' Language.Translate.
            dropDefTasse.Items.Add(New ListItem(Language.Translate("righe", ""), 0))
            dropDefTasse.Items.Add(New ListItem(Language.Translate("totale", ""), 1))
            dropDefTasse.Items.Add(New ListItem(Language.Translate("imponibile", ""), 2))
            Dim TipoDefPagamentoPagamento As Decimal = 0
            ' The posted tiposcontopagamento overrides the type unless the payment mode was just
            ' changed; in that case the type taken from the new mode stays. A non-numeric value
            ' throws in CType.
            If (Request("modalitapagamento") & "").Trim() <> "" AndAlso (Request("cambiomodpag") & "").Trim() = "true" Then
            ElseIf (Request("tiposcontopagamento") & "").Trim() <> "" Then
                TipoSconto = CType(Request("tiposcontopagamento"), Integer)
            End If

            ' The selection is the enum's numeric value as text, so it must be one of the item
            ' values 0, 1 or 2 added above, or the DropDownList rejects it.
            dropDefTasse.SelectedValue = TipoSconto
            ColTestoTabella.Controls.Add(dropDefTasse)
            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)
            '--------------------------------------------------------
            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.ColumnSpan = 4
            ColTestoTabella.Text = "&nbsp;"
            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)

            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.Width = Unit.Percentage(15)
            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("intestatario") Then
                ColTestoTabella.Text = Language("intestatario")
            Else
                ColTestoTabella.Text = "intestatario"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell

            ColTestoTabella.Width = Unit.Percentage(35)
            ' Holder search on an_enti, restricted by CODICE=CLIENTEFATTURAZIONE to entities that
            ' are their own billing client. Changing the holder reloads the window, so its
            ' contacts and addresses below are refiltered for the new holder.
            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaIntestatario", "an_enti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "RAGIONE"
            RicercaCausale.Width = Unit.Percentage(90)
            RicercaCausale.Filter = "CODICE=CLIENTEFATTURAZIONE"

            If (CodIntestatario & "").Trim() <> "" Then
                RicercaCausale.Value = (CodIntestatario & "").Trim()
            End If
            RicercaCausale.OnChangeValue = "DeActivateActionKeyList('windowcopia');DeActivateFunctionKeyList('toolwindowcopia');AjaxExecute('" & Parametri & "','" & ContenitoreRisposta & "','POST','windowcopia');"
            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell

            ColTestoTabella.Width = Unit.Percentage(15)
            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("contattoriferimento") Then
                ColTestoTabella.Text = Language("contattoriferimento")
            Else
                ColTestoTabella.Text = "contattoriferimento"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell

            ColTestoTabella.Width = Unit.Percentage(35)
            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaContattoRifIntestatario", "an_enti_cont", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "DESCRIZIONE"
            RicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            RicercaCausale.Width = Unit.Percentage(90)
            ' Contacts are filtered on the holder's code, with single quotes doubled so the code
            ' stays a valid SQL literal.
            RicercaCausale.Filter = "ELEMENTO='" & (objIntestatario.Codice & "").Replace("'", "''") & "'"

            Dim CodContattoRifIntestatario As Integer = 0
            ' Contact precedence: the posted value, then the invoice's ContattoRifIntestatario.
            ' Assigning the request text to an Integer converts it implicitly and throws if it is
            ' not numeric.
            If (Request("contattorifintestatario") & "").Trim() <> "" Then
                CodContattoRifIntestatario = Request("contattorifintestatario")
            ElseIf TestataFattura.ContattoRifIntestatario > 0 Then
                CodContattoRifIntestatario = TestataFattura.ContattoRifIntestatario
            End If

            ' The contact is kept only if it belongs to the holder's loaded Contatti, with each
            ' Codice converted by CDbl for the comparison. After switching holder, for example,
            ' the old contact code posted back is not found; personale stays False, the code is
            ' reset to 0 and the popup is left empty.
            personale = False
            Dim ObjPrelevaAnagraficaContatto As New FunzioniElementi.AnagraficaContatti
            If CodContattoRifIntestatario > 0 Then
                If Not objIntestatario.Contatti Is Nothing AndAlso objIntestatario.Contatti.Count > 0 Then
                    For Each ObjTemp As FunzioniElementi.AnagraficaContatti In objIntestatario.Contatti
                        ObjPrelevaAnagraficaContatto = ObjTemp
                        If CDbl(ObjPrelevaAnagraficaContatto.Codice) = CodContattoRifIntestatario Then
                            personale = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If personale = False Then CodContattoRifIntestatario = 0
            If CodContattoRifIntestatario > 0 Then RicercaCausale.Value = CodContattoRifIntestatario

            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)
            '------------------------------------------------------
            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            labelText = New Label()
            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("indirizzo") Then
                labelText.Text = Language("indirizzo")
            Else
                labelText.Text = "indirizzo"
            End If
            labelText.Text &= "&nbsp;"

            ColTestoTabella.Controls.Add(labelText)

            ' Counts the holder's rows in an_enti_indi whose STATO is null or empty. When there is
            ' more than one, a tooltip warning that several addresses exist and a ButtonError
            ' button are added to the label cell.
            Dim NumRighe As Integer = 0
            If objIntestatario.Indirizzi.Count > 0 Then
                Dim wherecollection As New Specialized.StringCollection
                wherecollection.Add("(STATO IS NULL OR STATO='')")
                NumRighe = Utility.GetCodeValue(DBData, "an_enti_indi", objIntestatario.Codice, "ELEMENTO", "COUNT(INDIRIZZO)", True, wherecollection, "", -1)
            End If
            If NumRighe > 1 Then
                If Language.ContainsKey("at_indirizzi") Then
                    ColTestoTabella.ToolTip = Language("at_indirizzi")
                Else
                    ColTestoTabella.ToolTip = "Attenzione: è presente più di un indirizzo"
                End If

                Dim buttonAt As HtmlInputButton = New HtmlInputButton()
                buttonAt.Attributes.Add("class", "ButtonError")

                ColTestoTabella.Controls.Add(buttonAt)
            End If

            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell With {.ColumnSpan = 3}
            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaIndirizzoIntestatario", "an_enti_indi", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.Width = Unit.Percentage(96)
            RicercaCausale.CodeField = "CODICE"
            ' Addresses are listed as a code plus a description built in SQL from DESCRIZIONE,
            ' INDIRIZZO, CIVICO and LOCALITA.
            RicercaCausale.DescriptionField = "CONCAT(DESCRIZIONE,' (',INDIRIZZO,' ',CIVICO,' ',LOCALITA,')')"
            RicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            RicercaCausale.Filter = "ELEMENTO='" & objIntestatario.Codice & "'"

            ' Address precedence: the posted value, then the invoice's IndirizzoIntestatario, then
            ' the holder's first loaded address.
            Dim CodIndirizzoIntestatario As Integer = 0
            If (Request("indirizzointestatario") & "").Trim() <> "" Then
                CodIndirizzoIntestatario = Request("indirizzointestatario")
            ElseIf TestataFattura.IndirizzoIntestatario > 0 Then
                CodIndirizzoIntestatario = TestataFattura.IndirizzoIntestatario
            ElseIf objIntestatario.Indirizzi.Count > 0 Then
                CodIndirizzoIntestatario = objIntestatario.Indirizzi(0).Codice
            End If
            ' The chosen address must exist, or the window is aborted with
            ' er_PrelevaAnagraficaIndirizzo_. It must also belong to the current holder; if it
            ' belongs to another element, assigning Nothing to the Integer sets it to 0 and the
            ' popup is left empty. This is what happens after a holder change.
            If CodIndirizzoIntestatario > 0 Then
                Dim PAIndirizzo As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodIndirizzoIntestatario)
                If PAIndirizzo.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & CodIndirizzoIntestatario)
                If (PAIndirizzo.Elemento & "").Trim() <> (objIntestatario.Codice & "").Trim() Then CodIndirizzoIntestatario = Nothing
            End If
            If CodIndirizzoIntestatario > 0 Then RicercaCausale.Value = CodIndirizzoIntestatario

            ColTestoTabella.Controls.Add(RicercaCausale)

            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)

            '-----------------------------------------------------------------------------
            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.ColumnSpan = 4
            ColTestoTabella.Text = "&nbsp;"
            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)

            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.Width = Unit.Percentage(15)
            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("clientefatturazione") Then
                ColTestoTabella.Text = Language("clientefatturazione")
            Else
                ColTestoTabella.Text = "clientefatturazione"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell
            ColTestoTabella.Width = Unit.Percentage(35)

            ' The billing client search uses the same self-billing filter as the holder. Changing
            ' it reloads the window, so its contacts and addresses, and the shipping client
            ' filter, follow the new choice.
            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaClieFatt", "an_enti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "RAGIONE"
            RicercaCausale.Width = Unit.Percentage(90)
            RicercaCausale.Filter = "CODICE=CLIENTEFATTURAZIONE"

            If (CodClienteFatt & "").Trim() <> "" Then
                RicercaCausale.Value = (CodClienteFatt & "").Trim()
            End If

            RicercaCausale.OnChangeValue = "DeActivateActionKeyList('windowcopia');DeActivateFunctionKeyList('toolwindowcopia');AjaxExecute('" & Parametri & "','" & ContenitoreRisposta & "','POST','windowcopia');"
            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell
            ColTestoTabella.Width = Unit.Percentage(15)
            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("contattoriferimento") Then
                ColTestoTabella.Text = Language("contattoriferimento")
            Else
                ColTestoTabella.Text = "contattoriferimento"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell

            ColTestoTabella.Width = Unit.Percentage(35)
            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaContattoRifFatturazione", "an_enti_cont", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "DESCRIZIONE"
            RicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            RicercaCausale.Width = Unit.Percentage(90)
            ' The contact popup and the ownership check below work as for the holder, but use the
            ' billing client's code and Contatti.
            RicercaCausale.Filter = "ELEMENTO='" & objClieFatt.Codice & "'"

            'Carico ora il Contatto di riferimento per il Cliente di Fatuatzione
            Dim CodContattoRifFatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim() <> "" Then
                CodContattoRifFatturazione = Request("contattoriffatturazione")
            ElseIf TestataFattura.ContattoRifFatturazione > 0 Then
                CodContattoRifFatturazione = TestataFattura.ContattoRifFatturazione
            End If

            ' A billing contact not found among the billing client's Contatti is reset to 0, so a
            ' contact left over from a previous billing client is dropped.
            personale = False
            If CodContattoRifFatturazione > 0 Then
                If Not objClieFatt.Contatti Is Nothing AndAlso objClieFatt.Contatti.Count > 0 Then
                    For Each ObjTemp As FunzioniElementi.AnagraficaContatti In objClieFatt.Contatti
                        ObjPrelevaAnagraficaContatto = ObjTemp
                        If CDbl(ObjPrelevaAnagraficaContatto.Codice) = CodContattoRifFatturazione Then
                            personale = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If personale = False Then CodContattoRifFatturazione = 0
            If CodContattoRifFatturazione > 0 Then RicercaCausale.Value = CodContattoRifFatturazione
            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)

            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            labelText = New Label()
            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("indirizzo") Then
                labelText.Text = Language("indirizzo")
            Else
                labelText.Text = "indirizzo"
            End If
            labelText.Text &= "&nbsp;"

            ColTestoTabella.Controls.Add(labelText)

            NumRighe = 0
            ' The same multiple-address warning as for the holder, counted on the billing client's
            ' addresses.
            If Not objClieFatt.Indirizzi Is Nothing And objClieFatt.Indirizzi.Count > 0 Then
                Dim wherecollection As New Specialized.StringCollection
                wherecollection.Add("(STATO IS NULL OR STATO='')")
                NumRighe = Utility.GetCodeValue(DBData, "an_enti_indi", objClieFatt.Codice, "ELEMENTO", "COUNT(INDIRIZZO)", True, wherecollection, "", -1)
            End If
            If NumRighe > 1 Then
                If Language.ContainsKey("at_indirizzi") Then
                    ColTestoTabella.ToolTip = Language("at_indirizzi")
                Else
                    ColTestoTabella.ToolTip = "at_indirizzi"
                End If

                Dim buttonAt As HtmlInputButton = New HtmlInputButton()
                buttonAt.Attributes.Add("class", "ButtonError")

                ColTestoTabella.Controls.Add(buttonAt)
            End If
            TestoTabella.Cells.Add(ColTestoTabella)


            ColTestoTabella = New TableCell With {.ColumnSpan = 3}

            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaIndirizzoClieFatt", "an_enti_indi", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.Width = Unit.Percentage(96)
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "CONCAT(DESCRIZIONE,' (',INDIRIZZO,' ',CIVICO,' ',LOCALITA,')')"
            RicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            RicercaCausale.Filter = "ELEMENTO='" & (objClieFatt.Codice & "").Trim() & "'"

            ' The billing address uses the same precedence and ownership check as the holder
            ' address, but against the billing client.
            Dim CodIndirizzoClieFatt As Integer = 0
            If (Request("indirizzocliefatt") & "").Trim() <> "" Then
                CodIndirizzoClieFatt = Request("indirizzocliefatt")
            ElseIf TestataFattura.IndirizzoClieFatt > 0 Then
                CodIndirizzoClieFatt = TestataFattura.IndirizzoClieFatt
            ElseIf objClieFatt.Indirizzi.Count > 0 Then
                CodIndirizzoClieFatt = objClieFatt.Indirizzi(0).Codice
            End If
            If CodIndirizzoClieFatt > 0 Then
                Dim PAIndirizzo As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodIndirizzoClieFatt)
                If PAIndirizzo.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & CodIndirizzoClieFatt)
                If (PAIndirizzo.Elemento & "").Trim() <> (objClieFatt.Codice & "").Trim() Then CodIndirizzoClieFatt = Nothing
            End If
            If CodIndirizzoClieFatt > 0 Then RicercaCausale.Value = CodIndirizzoClieFatt
            ColTestoTabella.Controls.Add(RicercaCausale)

            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)

            '-----------------------------------------------------------------------------
            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.ColumnSpan = 4
            ColTestoTabella.Text = "&nbsp;"
            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)

            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("spedizione") Then
                ColTestoTabella.Text = Language("spedizione")
            Else
                ColTestoTabella.Text = "spedizione"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell

            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaRifClieSped", "an_enti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "RAGIONE"
            RicercaCausale.Width = Unit.Percentage(90)

            'Procedura che permette di eliminare l'attivazione del filtro sul cliente destinatario
            Dim NonFiltroClieSped As Boolean
            ' The NONFILTCLIESPED entry in ListaParametri turns the shipping filter off. Its value
            ' is parsed as a Boolean and negated, so "True" disables the filter and "False" keeps
            ' it. When the key is absent or blank the filter is on. Text that Boolean.Parse cannot
            ' read throws and aborts the window.
            If ListaParametri.ContainsKey("NONFILTCLIESPED") AndAlso (ListaParametri("NONFILTCLIESPED") & "").Trim() <> "" Then
                NonFiltroClieSped = Not Boolean.Parse(ListaParametri("NONFILTCLIESPED"))
            Else
                NonFiltroClieSped = True
            End If

            ' With the filter on, only entities whose CLIENTEFATTURAZIONE is the current billing
            ' client can be chosen as shipping client.
            If NonFiltroClieSped Then RicercaCausale.Filter = "CLIENTEFATTURAZIONE='" & (objClieFatt.Codice & "").Trim() & "'"
            If (CodClienteSped & "").Trim() <> "" Then
                RicercaCausale.Value = (CodClienteSped & "").Trim()
            End If
            RicercaCausale.OnChangeValue = "DeActivateActionKeyList('windowcopia');DeActivateFunctionKeyList('toolwindowcopia');AjaxExecute('" & Parametri & "','" & ContenitoreRisposta & "','POST','windowcopia');"
            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)

            ' The row is added to the table here, before its contact cells. The table holds the
            ' row object itself, so the cells appended next still render in this row.
            Tabella.Rows.Add(TestoTabella)

            ColTestoTabella = New TableCell
            ColTestoTabella.CssClass = "BlueCell"
            If Language.ContainsKey("contattoriferimento") Then
                ColTestoTabella.Text = Language("contattoriferimento")
            Else
                ColTestoTabella.Text = "contattoriferimento"
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell

            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaContattoRifSpedizione", "an_enti_cont", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "DESCRIZIONE"
            RicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            RicercaCausale.Width = Unit.Percentage(90)
            ' Shipping contacts and addresses are filtered on the resolved shipping code, with
            ' quotes doubled, rather than on the loaded entity's Codice.
            RicercaCausale.Filter = "ELEMENTO='" & (CodClienteSped & "").Replace("'", "''") & "'"

            'Carico ora il Contatto di riferimento per il Cliente di destinatario
            Dim CodContattoRifSpedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim() <> "" Then
                CodContattoRifSpedizione = Request("contattorifspedizione")
            ElseIf TestataFattura.ContattoRiFSpedizione > 0 Then
                CodContattoRifSpedizione = TestataFattura.ContattoRiFSpedizione
            End If

            ' The shipping contact is kept only if it is found among the shipping client's
            ' Contatti; otherwise it is reset to 0, as for the other two parties.
            personale = False
            If CodContattoRifSpedizione > 0 Then
                If Not objClieSped.Contatti Is Nothing AndAlso objClieSped.Contatti.Count > 0 Then
                    For Each ObjTemp As FunzioniElementi.AnagraficaContatti In objClieSped.Contatti
                        Dim ObjContatto = ObjTemp
                        If CDbl(ObjContatto.Codice) = CodContattoRifSpedizione Then
                            personale = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If personale = False Then CodContattoRifSpedizione = 0
            If CodContattoRifSpedizione > 0 Then
                RicercaCausale.Value = CodContattoRifSpedizione
            End If
            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)

            '-----------------------------------------------------------------------------
            TestoTabella = New TableRow

            ColTestoTabella = New TableCell
            ' Label per Indirizzo su cliente spedizione
            labelText = New Label()
            ColTestoTabella.CssClass = "BlueCell"

            If Language.ContainsKey("indirizzo") Then
                labelText.Text = Language("indirizzo")
            Else
                labelText.Text = "indirizzo"
            End If
            labelText.Text &= "&nbsp;"

            ColTestoTabella.Controls.Add(labelText)

            NumRighe = 0
            ' The same multiple-address warning, counted on the shipping client's addresses.
            If objClieSped.Indirizzi.Count > 0 Then
                Dim wherecollection As New Specialized.StringCollection
                wherecollection.Add("(STATO IS NULL OR STATO='')")
                NumRighe = Utility.GetCodeValue(DBData, "an_enti_indi", objClieSped.Codice, "ELEMENTO", "COUNT(INDIRIZZO)", True, wherecollection, "", -1)
            End If
            If NumRighe > 1 Then
                If Language.ContainsKey("at_indirizzi") Then
                    ColTestoTabella.ToolTip = Language("at_indirizzi")
                Else
                    ColTestoTabella.ToolTip = "at_indirizzi"
                End If

                Dim buttonAt As HtmlInputButton = New HtmlInputButton()
                buttonAt.Attributes.Add("class", "ButtonError")

                ColTestoTabella.Controls.Add(buttonAt)
            End If
            TestoTabella.Cells.Add(ColTestoTabella)

            ColTestoTabella = New TableCell With {.ColumnSpan = 3}
            RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaIndirizzoClieSped", "an_enti_indi", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.Width = Unit.Percentage(96)
            RicercaCausale.CodeField = "CODICE"
            RicercaCausale.DescriptionField = "CONCAT(DESCRIZIONE,' (',INDIRIZZO,' ',CIVICO,' ',LOCALITA,')')"
            RicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            RicercaCausale.Filter = "ELEMENTO='" & (CodClienteSped & "").Replace("'", "''") & "'"

            ' The shipping address uses the same precedence and ownership check as the other
            ' addresses, but against the shipping client.
            Dim CodIndirizzoClieSped As Integer = 0
            If (Request("indirizzocliesped") & "").Trim() <> "" Then
                CodIndirizzoClieSped = Request("indirizzocliesped")
            ElseIf TestataFattura.IndirizzoClieSped > 0 Then
                CodIndirizzoClieSped = TestataFattura.IndirizzoClieSped
            ElseIf objClieSped.Indirizzi.Count > 0 Then
                CodIndirizzoClieSped = objClieSped.Indirizzi(0).Codice
            End If
            If CodIndirizzoClieSped > 0 Then
                Dim PAIndirizzo As FunzioniElementi.AnagraficaIndirizzo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBData, CodIndirizzoClieSped)
                If PAIndirizzo.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaIndirizzo_" & CodIndirizzoClieSped)
                If (PAIndirizzo.Elemento & "").Trim() <> (objClieSped.Codice & "").Trim() Then CodIndirizzoClieSped = Nothing
            End If
            If CodIndirizzoClieSped > 0 Then RicercaCausale.Value = CodIndirizzoClieSped

            ColTestoTabella.Controls.Add(RicercaCausale)
            TestoTabella.Cells.Add(ColTestoTabella)
            Tabella.Rows.Add(TestoTabella)


            ' Invoice references are offered only when the causale is not FatturaItaliaOnCloud.
            ' Filtro_CausaleRifFatt and ColIntestatario are comma-separated lists.
            ' TipoDocTrasmitter lists the transmission document types of the Trasmitter flow.
            If Not ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.FatturaItaliaOnCloud Then
                ' Inserisco eventuali dati su riferimento fatture
                Dim Filtro_CausaleRifFatt As String = FunzioniAnagrafiche.RecuperaCausaliVenditaPerRifFatture(DBData, ObjCausale.TipoCausale)
                Dim ColIntestatario As String = FunzioniElementi.RecuperaStoricoIntestatarioCliente(DBData, objIntestatario.Codice)
                Dim TipoDocTrasmitter As String = FunzioniAnagrafiche.RecuperaListaCodTipoDocTrasmDaFlusso(DBData, FunzioniAnagrafiche.TipiDiFlusso.Trasmitter)

                TestoTabella = New TableRow

                ColTestoTabella = New TableCell
                ColTestoTabella.ColumnSpan = 4
                ColTestoTabella.Text = "&nbsp;"
                TestoTabella.Cells.Add(ColTestoTabella)
                Tabella.Rows.Add(TestoTabella)

                TestoTabella = New TableRow
                ColTestoTabella = New TableCell
                ColTestoTabella.CssClass = "BlueCell"
                If Language.ContainsKey("riferimentifatture") Then
                    ColTestoTabella.Text = Language("riferimentifatture")
                Else
                    ColTestoTabella.Text = "riferimentifatture"
                End If
                TestoTabella.Cells.Add(ColTestoTabella)

                ColTestoTabella = New TableCell With {.ColumnSpan = 3}
                ' References are searched in dt_fatven_head by CHIAVE and shown as the invoice
                ' number plus its date, formatted dd/mm/yyyy in SQL, with the newest key first.
                RicercaCausale = New PopUpRicerca.PopupRicerca(Login, "RicercaRiferimentiFatture", "dt_fatven_head", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
                RicercaCausale.Width = Unit.Percentage(96)
                RicercaCausale.CodeField = "CHIAVE"
                RicercaCausale.DescriptionField = "CONCAT(NUMEROFATTURA,' del '," & Utility.SQL_DateFormat("DATAFATTURA", Nothing, "%d/%m/%Y") & ")"
                ' Each comma list becomes an SQL IN list by replacing commas with ','; for
                ' example, A,B becomes IN('A','B'). Only invoices of the holder's codes and of the
                ' allowed causali appear. Single selection is the default.
                RicercaCausale.Filter = "INTESTATARIO IN('" & ColIntestatario.Replace(",", "','") & "') AND CAUSALE IN('" & Filtro_CausaleRifFatt.Replace(",", "','") & "') "
                RicercaCausale.orderBy = "CHIAVE DESC"
                RicercaCausale.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.single

                ' Imposto un filtro per la data
                If ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Fattura OrElse ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.FatturaAlCliente Then
                    ' For Fattura and FatturaAlCliente, only invoices dated on or before
                    ' DataFattura are listed, compared as integers. Several references may be
                    ' picked unless the causale's TipoDocTrasm is in the Trasmitter list.
                    RicercaCausale.Filter &= " AND DATAFATTURA <= " & DataFattura
                    If Not ListaContieneCodice(TipoDocTrasmitter, ObjCausale.TipoDocTrasm) Then
                        RicercaCausale.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.multiple
                    End If
                End If
                RicercaCausale.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                ' Reference precedence: the posted value comes first. Next, when the causale type
                ' differs from that of the original invoice and is Fattura or FatturaAlCliente,
                ' the original invoice itself is used. Last, on a request carrying no
                ' riferimentifatture key at all, the original invoice's own references are used.
                ' Testing Is Nothing rather than empty means a list the user has cleared is not
                ' refilled on reload.
                If (Request("riferimentifatture") & "").Trim() <> "" Then
                    RicercaCausale.Value = Request("riferimentifatture")
                ElseIf ObjCausale.TipoCausale <> NewObjCausale.TipoCausale AndAlso (ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.Fattura OrElse ObjCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.FatturaAlCliente) Then
                    RicercaCausale.Value = TestataFattura.Chiave
                ElseIf Request("riferimentifatture") Is Nothing AndAlso TestataFattura.RiferimentiFatture.IsNotEmpty Then
                    RicercaCausale.Value = TestataFattura.RiferimentiFatture
                End If
                ColTestoTabella.Controls.Add(RicercaCausale)
                TestoTabella.Cells.Add(ColTestoTabella)

                Tabella.Rows.Add(TestoTabella)
            End If

            '-----------------------------------------------------------------------------
            TestoTabella = New TableRow
            ColTestoTabella = New TableCell

            ColTestoTabella.ColumnSpan = 4
            ColTestoTabella.Text = "&nbsp;"
            TestoTabella.Cells.Add(ColTestoTabella)

            Tabella.Rows.Add(TestoTabella)

            TestoTabella = New TableRow
            ColTestoTabella = New TableCell
            ColTestoTabella.ColumnSpan = 4
            ColTestoTabella.HorizontalAlign = HorizontalAlign.Right

            Dim ButtonConferma As New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Confirm posts the same fields plus confermato=true. Any &confermato=windowdati
            ' fragment is removed first, so the flag is not sent twice with different values.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowcopia');DeActivateFunctionKeyList('toolwindowcopia');AjaxExecute('" & Parametri.Replace("&confermato=windowdati", "") & "&confermato=true','" & ContenitoreRisposta & "','POST','windowcopia');")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            ColTestoTabella.Controls.Add(ButtonConferma)


            TestoTabella.Cells.Add(ColTestoTabella)
            Tabella.Rows.Add(TestoTabella)

            ' The table is wrapped in a single-cell PadTable and added to Window only after every
            ' row is built, so a failure anywhere above leaves the window without it.
            ColContenitoreDati.Controls.Add(Tabella)
            ContenitoreDati.Cells.Add(ColContenitoreDati)

            TableTestata.Rows.Add(ContenitoreDati)


            Window.Controls.Add(TableTestata)

        Catch ex As Exception
            ' Every failure, including the er_ messages thrown above, is logged with the current
            ' user and the method returns normally without adding the table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
