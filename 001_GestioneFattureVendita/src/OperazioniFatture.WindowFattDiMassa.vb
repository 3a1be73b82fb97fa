' Builds the filter dialog for printing invoices in bulk and checks the values it sends back.
' GeneraWindowFattDiMassa_Tabella reads each current filter from the request and fills a table
' inside Window. The table holds invoice and shipping date pickers, a local/foreign dropdown,
' lookup popups for nation, causal, agent and billing customer, an optional archive-and-send
' checkbox and a confirm button. The dropdown and the button both post the same client-built query
' string through AjaxExecute; the button also adds confermato=windowelenco.
' ControllaDatiFattDiMassa checks those request keys and returns the language key of the first
' rule that fails, or an empty string.
#Region "Import"
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports System.Math
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniContabili
Imports PWKernel.FunzioniStampe
Imports SelezionaData
Imports PopUpRicerca
#End Region

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

#End Region

#Region "Fatture"
#Region "Stampa"
    'creazione finestra di dialogo 
    Private Sub GeneraWindowFattDiMassa_Tabella(ByRef Window As WebWindow.WebWindow)
        ' The connection is opened inside the Try, so the Finally closes it on every path,
        ' including when an exception is only logged.
        Dim Connessione As New Odbc.OdbcConnection


        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ' The causal codes arrive as a comma-separated list. A trailing comma is trimmed so
            ' that the filter built further down gets no empty entry. For example, "F1,F2,"
            ' becomes "F1,F2" and then CODICE IN('F1','F2').
            Dim strWhereCausaliFatt As String
            'Recupera la stringa con le causali per le quali esiste una registrazione
            strWhereCausaliFatt = FunzioniAnagrafiche.RecuperaCausaliVenditaDaTipo(Connessione, TipoCausaleVendita.FATTURA)
            If strWhereCausaliFatt.EndsWith(",") Then
                strWhereCausaliFatt = strWhereCausaliFatt.TrimEnd(","c)
            End If

            'crea intestazione tabella
            GeneraWindowFattDiMassa_Tabella_Intestazione(Window)

            Dim tipoElemento As String = "consorzio"
            If (Request("tipoelemento") IsNot Nothing AndAlso Request("tipoelemento").Trim() <> "") Then
                tipoElemento = Request("tipoelemento")
            End If

            'url (serve sempre quindi metto ad inizio funzione
            Dim url As String
            Dim lblArchiviaEdInviaFatture As New Label


            ' A result of zero or less adds both the ifstampafatture parameter to the url and the
            ' CheckStampaFatture checkbox. Both use the same test, so the client script never
            ' reads an element that was not rendered.
            Dim RecuperaConfigurazione As Integer = FunzioniStampe.VerificaPresenzaConfigurazione(PWKernel.FunzioniStampe.Tipologia.FTPDest, Login.Utente)


            ' url is a fragment of a JavaScript single-quoted literal, not a finished address.
            ' Server values are JavaScriptStringEncode-d. Each '+ … +' segment closes the literal
            ' and joins a client expression that reads a control's value when the handler fires.
            ' It is therefore only valid inside the quotes of the onchange and onclick handlers
            ' below.
            url = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
            url &= "&page=" & HttpUtility.JavaScriptStringEncode(Request("page"))
            url &= "&azione=" & HttpUtility.JavaScriptStringEncode(Request("azione"))
            ' Each date is joined client-side as year, month and day padded to widths 4, 2 and 2.
            ' Month 3 and day 5 therefore become "03" and "05", giving the eight-digit yyyyMMdd
            ' form that ControllaDatiFattDiMassa parses. The element IDs depend on the IDs passed
            ' to the SelezionaData constructors below, so renaming one side breaks the other.
            url &= "&datada='+ PadLeftNumber($('" & ClientID & "_SelDataDa_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataDa_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataDa_Giorno').value, 2) +'"
            url &= "&dataa='+ PadLeftNumber($('" & ClientID & "_SelDataA_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataA_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataA_Giorno').value, 2) +'"

            url &= "&dataspedda='+ PadLeftNumber($('" & ClientID & "_SelDataSpedDa_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataSpedDa_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataSpedDa_Giorno').value, 2) +'"
            url &= "&dataspeda='+ PadLeftNumber($('" & ClientID & "_SelDataSpedA_Anno').value, 4) + PadLeftNumber($('" & ClientID & "_SelDataSpedA_Mese').value, 2) + PadLeftNumber($('" & ClientID & "_SelDataSpedA_Giorno').value, 2) +'"

            ' Lookup values come from the hidden fields of the popups and are passed through
            ' encodeURIComponent. itaest is sent raw because its option values are the digits 0 to
            ' 4.
            url &= "&nazione='+encodeURIComponent($('" & ClientID & "_RicercaNazione_Hidden').value)+'"
            url &= "&causale='+encodeURIComponent($('" & ClientID & "_RicercaCausale_Hidden').value)+'"
            url &= "&agente='+encodeURIComponent($('" & ClientID & "_RicercaAgente_Hidden').value)+'"
            url &= "&cliefatt='+encodeURIComponent($('" & ClientID & "_RicercaClieFatt_Hidden').value)+'"
            url &= "&itaest='+ $('" & ClientID & "_DropItaEst').value +'"
            If RecuperaConfigurazione <= 0 Then
                url &= "&ifstampafatture='+$('" & ClientID & "_CheckStampaFatture').checked+'"
            End If

            GeneraUrl(url, True, False, False)


            'crea tabella controlli
            Dim TabellaFadMas As New Table
            TabellaFadMas.CssClass = "PadTable"
            TabellaFadMas.Width = Unit.Percentage(100)

            Dim RigaFadMas As New TableRow
            Dim CellaFadMas As New TableCell
            CellaFadMas.CssClass = "PadCell"

            Dim Riga As TableRow
            Dim Cella As TableCell

            'creazione tabella Tabellafattcentr
            Dim TabellaFattCentr = New Table
            TabellaFattCentr.ID = "TabellaFattCentr"
            TabellaFattCentr.CssClass = "WhiteTable"
            TabellaFattCentr.Width = Unit.Percentage(100)
            TabellaFattCentr.CellPadding = 1
            TabellaFattCentr.CellSpacing = 0


            Riga = New TableRow

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(25)
            ' Each caption is looked up in Language and falls back to the key itself, so a missing
            ' translation shows the key.
            If Language.ContainsKey("rangedate") Then
                Cella.Text = Language("rangedate")
            Else
                Cella.Text = "rangedate"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("da") Then
                Cella.Text = Language("da")
            Else
                Cella.Text = "da"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            ' The Data variable is reused for all four pickers. Each picker is pre-filled only
            ' when its request value passes Utility.IsDate, so a dialog rebuilt by the dropdown
            ' keeps the dates already entered.
            Dim Data As New SelezionaData.SelezionaData(Login, "SelDataDa", ClientID & "_Container5", False)
            Data.HighLight = True
            If (Request("datada") IsNot Nothing AndAlso Request("datada").Trim <> "") Then
                If Utility.IsDate(Request("datada")) Then
                    Data.Parse(Request("datada"))
                End If
            End If

            Cella.Controls.Add(Data)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            Cella.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("a") Then
                Cella.Text = Language("a")
            Else
                Cella.Text = "a"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            Data = New SelezionaData.SelezionaData(Login, "SelDataA", ClientID & "_Container5", False)
            Data.HighLight = True
            If (Request("dataa") IsNot Nothing AndAlso Request("dataa").Trim <> "") Then
                If Utility.IsDate(Request("dataa")) Then
                    Data.Parse(Request("dataa"))
                End If
            End If
            Cella.Controls.Add(Data)
            Riga.Cells.Add(Cella)

            ' The 5% cell completes six columns (25+10+25+10+25+5 = 100). The later rows with
            ' ColumnSpan 5 and 6 depend on that count.
            Cella = New TableCell
            Cella.Width = Unit.Percentage(5)
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            Riga = New TableRow

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(25)
            If Language.ContainsKey("datasped") Then
                Cella.Text = Language("datasped")
            Else
                Cella.Text = "datasped"
            End If
            If Language.ContainsKey("dataspedizione") Then
                Cella.ToolTip = Language("dataspedizione")
            Else
                Cella.ToolTip = "dataspedizione"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            If Language.ContainsKey("da") Then
                Cella.Text = Language("da")
            Else
                Cella.Text = "da"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            ' The shipping date pickers do not set HighLight, unlike the invoice date pickers
            ' above.
            Data = New SelezionaData.SelezionaData(Login, "SelDataSpedDa", ClientID & "_Container5", False)

            If (Request("dataspedda") IsNot Nothing AndAlso Request("dataspedda").Trim <> "") Then
                If Utility.IsDate(Request("dataspedda")) Then
                    Data.Parse(Request("dataspedda"))
                End If
            End If

            Cella.Controls.Add(Data)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            Cella.HorizontalAlign = HorizontalAlign.Center
            If Language.ContainsKey("a") Then
                Cella.Text = Language("a")
            Else
                Cella.Text = "a"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            Data = New SelezionaData.SelezionaData(Login, "SelDataSpedA", ClientID & "_Container5", False)
            If (Request("dataspeda") IsNot Nothing AndAlso Request("dataspeda").Trim <> "") Then
                If Utility.IsDate(Request("dataspeda")) Then
                    Data.Parse(Request("dataspeda"))
                End If
            End If
            Cella.Controls.Add(Data)
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.Width = Unit.Percentage(5)
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            Riga = New TableRow

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("locaest") Then
                Cella.Text = Language("locaest")
            Else
                Cella.Text = "locaest"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 5
            Dim DropItaEst As New DropDownList
            DropItaEst.Width = Unit.Pixel(200)
            DropItaEst.ID = "DropItaEst"
            Dim item As ListItem

            ' The empty item, value 0, applies no nation restriction. Values 1 to 4 drive the
            ' filters on the nation and customer lookups.
            item = New ListItem("", 0)
            DropItaEst.Items.Add(item)

            item = New ListItem
            item.Value = 1
            If Language.ContainsKey("locale") Then
                item.Text = Language("locale")
            Else
                item.Text = "locale"
            End If
            DropItaEst.Items.Add(item)

            item = New ListItem
            item.Value = 2
            If Language.ContainsKey("estero") Then
                item.Text = Language("estero")
            Else
                item.Text = "estero"
            End If
            DropItaEst.Items.Add(item)

            item = New ListItem
            item.Value = 3
            If Language.ContainsKey("cee") Then
                item.Text = Language("cee")
            Else
                item.Text = "cee"
            End If
            DropItaEst.Items.Add(item)

            item = New ListItem
            item.Value = 4
            If Language.ContainsKey("extracee") Then
                item.Text = Language("extracee")
            Else
                item.Text = "extracee"
            End If
            DropItaEst.Items.Add(item)

            If (Request("itaest") IsNot Nothing AndAlso Request("itaest").Trim <> "") Then
                DropItaEst.SelectedValue = Request("itaest")
            End If

            ' A change posts the current values without confermato into the request's container2.
            ' This method then runs again with the new itaest, so the nation and customer filters
            ' are rebuilt from it.
            DropItaEst.Attributes.Add("onchange", "DeActivateActionKeyList('windowfattdimassa');DeActivateFunctionKeyList('toolwindowfattdimassa');AjaxExecute('" & url & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowfattdimassa');")
            Cella.Controls.Add(DropItaEst)
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            Riga = New TableRow

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("nazione") Then
                Cella.Text = Language("nazione")
            Else
                Cella.Text = "nazione"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 5
            ' itaest narrows the nation list against Login.NazioneAzienda: 1 keeps only that code,
            ' 2 keeps every other code, 3 keeps other codes with UE=1, and 4 keeps other codes
            ' with UE=0. For example, itaest 3 appends " CODICE<>n AND UE=1". A non-numeric itaest
            ' makes CDbl throw, and the Catch logs it before the table is added to Window.
            Dim RicercaNazione As New PopUpRicerca.PopupRicerca(Login, "RicercaNazione", "an_nazioni", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaNazione.Width = Unit.Pixel(200)
            RicercaNazione.CodeField = "CODICE"
            RicercaNazione.DescriptionField = "DESCRIZIONE"
            If (Request("itaest") IsNot Nothing AndAlso Request("itaest").Trim <> "") Then
                If CDbl(Request("itaest").Trim) = 1 Then
                    RicercaNazione.Filter &= " CODICE=" & Login.NazioneAzienda
                ElseIf CDbl(Request("itaest").Trim) = 2 Then
                    RicercaNazione.Filter &= " CODICE<>" & Login.NazioneAzienda
                ElseIf CDbl(Request("itaest").Trim) = 3 Then
                    RicercaNazione.Filter &= " CODICE<>" & Login.NazioneAzienda & " AND UE=1"
                ElseIf CDbl(Request("itaest").Trim) = 4 Then
                    RicercaNazione.Filter &= " CODICE<>" & Login.NazioneAzienda & " AND UE=0"
                End If
            End If
            RicercaNazione.FiltraDitta = False
            RicercaNazione.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
            If (Request("nazione") IsNot Nothing AndAlso Request("nazione").Trim <> "") Then
                RicercaNazione.Value = If(Request("nazione"), "")
            End If
            Cella.Controls.Add(RicercaNazione)
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            Riga = New TableRow

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("causale") Then
                Cella.Text = Language("causale")
            Else
                Cella.Text = "causale"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 5
            Dim RicercaCausale As New PopUpRicerca.PopupRicerca(Login, "RicercaCausale", "an_causaliven", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaCausale.LimiteDiRigheContainerOpzioni = NumeroRigheAutocompletamento
            ' Restricts the causal lookup to the codes found earlier. When that list is empty, the
            ' filter becomes CODICE IN(''), which matches only an empty code.
            RicercaCausale.Filter = "CODICE IN('" & strWhereCausaliFatt.Replace(",", "','") & "')"
            RicercaCausale.Width = Unit.Pixel(200)
            If (Request("causale") IsNot Nothing AndAlso Request("causale").Trim <> "") Then
                RicercaCausale.Value = Request("causale")
            End If
            Cella.Controls.Add(RicercaCausale)
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("agente") Then
                Cella.Text = Language("agente")
            Else
                Cella.Text = "agente"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 5

            Dim RicercaAgente As New PopUpRicerca.PopupRicerca(Login, "RicercaAgente", "an_enti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            RicercaAgente.Filter = "TIPO='AGENTE'"
            ' Agents are limited unless AUTORIZZATUTTIAGENTI parses to True. A non-empty
            ' AGENTIAUTORIZZATI list such as "A1,A2" appends AND CODICE IN ('A1','A2'). When
            ' neither key is present, every agent is offered. ControllaDatiFattDiMassa enforces
            ' the same rule on submit.
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
                'nessun filtro aggiuntivo
            Else
                If ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                    RicercaAgente.Filter &= " AND CODICE IN ('" & ListaFunzioni("AGENTIAUTORIZZATI").Replace(",", "','") & "')"
                End If
            End If
            RicercaAgente.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.[Single]
            RicercaAgente.CodeField = "CODICE"
            RicercaAgente.DescriptionField = "RAGIONE"
            RicercaAgente.Width = Unit.Pixel(200)

            If (Request("agente") IsNot Nothing AndAlso Request("agente").Trim <> "") Then
                RicercaAgente.Value = Request("agente")
            Else
                'se viene aperta la funzioe con un elemento in esso collegato e si tratta di un agente, si compila il campo agente
                If Login.ElementoCollegato <> "" Then
                    ' With no agent in the request, the first code of ElementoCollegato is loaded.
                    ' If that code is not found, the thrown er_ key is only logged by the Catch
                    ' and the table is not built. If the element is an agent, it pre-fills the
                    ' lookup.
                    Dim AnagraficaElementi As AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Connessione, Login.ElementoCollegato.Split(","c)(0), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NessunIndirizzo, False, False, False, False, False)
                    If (AnagraficaElementi.Codice Is Nothing OrElse AnagraficaElementi.Codice.Trim = "") Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & Login.ElementoCollegato.Split(","c)(0))
                    End If
                    If AnagraficaElementi.Tipo = "AGENTE" Then
                        RicercaAgente.Value = AnagraficaElementi.Codice
                    End If
                End If


            End If

            Cella.Controls.Add(RicercaAgente)
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            Riga = New TableRow

            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            If Language.ContainsKey("cliefatt") Then
                Cella.Text = Language("cliefatt")
            Else
                Cella.Text = "cliefatt"
            End If
            Riga.Cells.Add(Cella)

            Cella = New TableCell
            Cella.ColumnSpan = 5
            Dim RicercaClieFatt As New PopUpRicerca.PopupRicerca(Login, "RicercaClieFatt", "an_enti", ClientID & "_Container4", Login.DBAziendaString, Application, ClientID & "_Container5", False, Nothing)
            ' Only customers whose CODICE equals ELEMENTO are offered. The itaest cases match the
            ' nation lookup but test NAZIONE. Cases 3 and 4 go through a subquery on an_nazioni
            ' that also excludes an empty code.
            RicercaClieFatt.Filter = "TIPO='CLIENTE' AND CODICE=ELEMENTO"
            RicercaClieFatt.CodeField = "CODICE"
            RicercaClieFatt.DescriptionField = "RAGIONE"

            If (Request("itaest") IsNot Nothing AndAlso Request("itaest").Trim <> "") Then
                If CDbl(Request("itaest").Trim) = 1 Then
                    RicercaClieFatt.Filter &= " AND NAZIONE=" & Login.NazioneAzienda
                ElseIf CDbl(Request("itaest").Trim) = 2 Then
                    RicercaClieFatt.Filter &= " AND NAZIONE<>" & Login.NazioneAzienda
                ElseIf CDbl(Request("itaest").Trim) = 3 Then
                    RicercaClieFatt.Filter &= " AND NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE CODICE<>'' AND CODICE<>" & Login.NazioneAzienda & " AND UE=1)"
                ElseIf CDbl(Request("itaest").Trim) = 4 Then
                    RicercaClieFatt.Filter &= " AND NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE CODICE<>'' AND CODICE<>" & Login.NazioneAzienda & " AND UE=0)"
                End If
            End If
            RicercaClieFatt.Width = Unit.Pixel(200)

            If (Request("cliefatt") IsNot Nothing AndAlso Request("cliefatt").Trim <> "") Then
                RicercaClieFatt.Value = Request("cliefatt")
            End If
            Cella.Controls.Add(RicercaClieFatt)
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 6
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            ' Only rendered when the url carries ifstampafatture, because both use the same
            ' condition on RecuperaConfigurazione.
            If RecuperaConfigurazione <= 0 Then
                Riga = New TableRow
                Cella = New TableCell
                Cella.ColumnSpan = 6
                lblArchiviaEdInviaFatture = New Label
                lblArchiviaEdInviaFatture.CssClass = "BlueCell"
                If Language.ContainsKey("archiviaedinviafatture") Then
                    lblArchiviaEdInviaFatture.Text = Language("archiviaedinviafatture")
                Else
                    lblArchiviaEdInviaFatture.Text = "archiviaedinviafatture"
                End If
                Cella.Controls.Add(lblArchiviaEdInviaFatture)


                Dim CheckStampaFatture As New HtmlInputCheckBox
                CheckStampaFatture.ID = "CheckStampaFatture"
                ' prefattura=true forces the box unchecked and disabled. Otherwise the box is
                ' restored from ifstampafatture, which the client sends as the "true" or "false"
                ' text of checked.
                If (Request("prefattura") IsNot Nothing AndAlso Request("prefattura").Trim = "true") Then
                    CheckStampaFatture.Checked = False
                    CheckStampaFatture.Disabled = True
                Else
                    If (Request("ifstampafatture") IsNot Nothing AndAlso Request("ifstampafatture").Trim <> "") Then
                        CheckStampaFatture.Checked = Boolean.Parse(Request("ifstampafatture"))
                    End If
                End If
                Cella.Controls.Add(CheckStampaFatture)
                Riga.Cells.Add(Cella)
                TabellaFattCentr.Rows.Add(Riga)
            End If

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 6
            Cella.Text = "&nbsp;"
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            Riga = New TableRow
            Cella = New TableCell
            Cella.ColumnSpan = 6
            Cella.HorizontalAlign = HorizontalAlign.Right
            Dim ButtonConferma As HtmlInputButton
            ButtonConferma = New HtmlInputButton
            ButtonConferma.ID = "ButtonConferma"
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            ' Sends the same query as the dropdown plus confermato=windowelenco. The action and
            ' function key lists are deactivated first, as they are in the dropdown handler.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowfattdimassa');DeActivateFunctionKeyList('toolwindowfattdimassa');AjaxExecute('" & url & "&confermato=windowelenco','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowfattdimassa');")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "conferma"
            End If
            Cella.Controls.Add(ButtonConferma)
            Riga.Cells.Add(Cella)
            TabellaFattCentr.Rows.Add(Riga)

            CellaFadMas.Controls.Add(TabellaFattCentr)
            RigaFadMas.Cells.Add(CellaFadMas)
            TabellaFadMas.Rows.Add(RigaFadMas)
            Window.Controls.Add(TabellaFadMas)
            ' The connection is closed here on success. The Finally checks State so that it does
            ' not close it a second time.
            Connessione.Close()

        Catch ex As Exception
            ' The exception is logged and not rethrown. Window then holds the header from
            ' GeneraWindowFattDiMassa_Tabella_Intestazione, plus whatever was added before the
            ' failure, but not this table, which is added last.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            'chiudo la connessione se non l'ho già fatto
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Sub

    'esegue i controlli sui dati inseriti per la stampa delle fatture di un elemento (ritorna nel codice della lingua)
    Private Function ControllaDatiFattDiMassa() As String

        ' Returns the language key of the first failing check ("at_…"), or "" when every check
        ' passes. Any exception, including ones thrown on purpose below, is logged and turns into
        ' "er_ControllaDatiFattDiMassa".
        Try
            If (Request("datada") Is Nothing) OrElse (Request("datada").Trim = "") OrElse Not Utility.IsDate(Request("datada")) Then
                Return "at_rangedate"
            End If

            If (Request("dataa") Is Nothing) OrElse (Request("dataa").Trim = "") OrElse Not Utility.IsDate(Request("dataa")) Then
                Return "at_rangedate"
            End If
            ' Both values are eight-digit year-month-day strings, so comparing them as text orders
            ' them the same way as comparing them as dates.
            If (Request("datada") > Request("dataa")) Then
                Return "at_rangedate"
            End If

            'conversione in data
            Dim datada As Date = Date.ParseExact(Request("datada"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToShortDateString
            Dim dataa As Date = Date.ParseExact(Request("dataa"), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToShortDateString

            'Se è specificata la causale
            If (Request("causale") IsNot Nothing AndAlso Request("causale").Trim <> "") Then
                ' An unknown causal throws. Only the log keeps the er_RecuperaCausaleVendita key;
                ' the caller receives er_ControllaDatiFattDiMassa.
                Dim Causale As CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(Request("causale").Trim)
                If (Causale.Codice Is Nothing OrElse Causale.Codice.Trim = "") Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & Request("causale"))
                Else
                    'Se la causale non prevede la data di competenza fissa
                    If Not Causale.DataCompetenzaFix Then
                        'Il periodo deve essere compreso nello stesso mese
                        If datada.Month <> dataa.Month OrElse datada.Year <> dataa.Year Then
                            ' Without a fixed competence date, and also when no causal is given,
                            ' the range must fall in one month of one year. A range from month 3
                            ' to month 4, or from month 1 of one year to month 1 of the next,
                            ' returns at_mesedate.
                            Return "at_mesedate"
                        End If
                    End If
                End If
            Else
                'Il periodo deve essere compreso nello stesso mese
                If datada.Month <> dataa.Month OrElse datada.Year <> dataa.Year Then
                    Return "at_mesedate"
                End If
            End If

            ' Shipping dates are optional. An empty value or a value that parses to 0 skips the
            ' check. A non-numeric value makes Integer.Parse throw, which returns the er_ key. An
            ' eight-digit yyyyMMdd value fits in an Integer.
            If (Request("dataspedda") IsNot Nothing AndAlso Request("dataspedda").Trim <> "") AndAlso Integer.Parse(Request("dataspedda").Trim) > 0 _
                AndAlso (Not Utility.IsDate(Request("dataspedda"))) Then
                Return "at_dataspedda"
            End If

            If (Request("dataspeda") IsNot Nothing AndAlso Request("dataspeda").Trim <> "") AndAlso Integer.Parse(Request("dataspeda").Trim) > 0 _
                AndAlso (Not Utility.IsDate(Request("dataspeda"))) Then
                Return "at_dataspeda"
            End If


            ' A missing or empty end compares as an empty string. A shipping start date given
            ' without an end date therefore returns at_datesped.
            If (Request("dataspedda") > Request("dataspeda")) Then
                Return "at_datesped"
            End If

            ' Applies the same rule used to filter the agent lookup. When a restricting list
            ' exists, an agent must be given and must equal one list entry after Trim. With list
            ' "A1,A2", agent "A3" returns at_agente.
            If ListaFunzioni.ContainsKey("AUTORIZZATUTTIAGENTI") AndAlso Boolean.Parse(ListaFunzioni("AUTORIZZATUTTIAGENTI")) Then
                'nessun filtro aggiuntivo
            Else
                If ListaFunzioni.ContainsKey("AGENTIAUTORIZZATI") AndAlso ListaFunzioni("AGENTIAUTORIZZATI") <> "" Then
                    If (Request("agente") Is Nothing OrElse Request("agente").Trim = "") Then
                        Return "at_agente"
                    ElseIf Array.IndexOf(ListaFunzioni("AGENTIAUTORIZZATI").Split(","c), Request("agente").Trim) < 0 Then
                        Return "at_agente"
                    End If
                End If
            End If

            ' An empty string means every check passed.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiFattDiMassa"
        End Try

    End Function
#End Region

#End Region

End Class
