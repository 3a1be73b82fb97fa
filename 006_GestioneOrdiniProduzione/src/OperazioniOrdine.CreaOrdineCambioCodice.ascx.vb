' Lets a user turn one phase of an existing production order into a new production order for a
' different product code, and close the original order. GeneraWindowCreaOrdineCambioCodice_Tabella
' builds the form from the phase named in the request and wires a confirm button that posts the
' typed values back with confirmato=true. CreaOrdineCambioCodice then writes everything inside one
' transaction: the new order, its single component, a storage phase, the sales-order lot and
' request links when the origin order has a sales line, and the closing of the origin order. On
' failure it rolls back and VaiWindowCreaOrdineCambioCodice reopens the form with an error key. A
' separate window for editing a product description is also built here.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports System.Web.UI.HtmlControls
Imports System.Globalization
Imports System.Collections.Generic
Imports OnBarcode.Barcode.BarcodeScanner
Imports System.Collections.Specialized
Imports ControlliGrafici
Imports System.Collections
Imports SelezionaData
Imports System.Math
Imports FileUpload
Imports ExcelMaker.ExcelMaker
Imports PWKernel.FunzioniOrdiniProduzione

#End Region

Partial Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region " Proprietà "

    ' -- PWKernel --

    '***********************************************************************************
    '***********************************************************************************

#End Region

#Region "Funzioni"

    ''' <summary>
    ''' Builds the change-code form into Window. Phase, phase registry entry and origin order are
    ''' all looked up before the header is added, so a failed lookup leaves the window empty. A
    ''' failure after the header leaves only the header. Errors are logged and never rethrown.
    ''' </summary>
    Private Sub GeneraWindowCreaOrdineCambioCodice_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim Conn As New OdbcConnection()

        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            'dichiarazioni
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Login)
            Dim FunzioniOrdiniProduzione As New PWKernel.FunzioniOrdiniProduzione(Login)

            Dim Tabella As Table
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing

            Dim DatiFasediProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            ' CInt throws on a missing or non-numeric chiavefase, and a key of 0 or less means no
            ' phase was found; both end in the Catch below.
            DatiFasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Conn, CInt(Request("chiavefase")))
            If DatiFasediProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & Request("chiavefase"))

            'Recupero anagrafica fase di produzione selezionata
            Dim DatiFaseProduzione As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
            DatiFaseProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(Conn, DatiFasediProduzione.CodiceFase)
            If Trim(DatiFaseProduzione.Codice) = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & DatiFasediProduzione.CodiceFase)

            Dim DatiOrdine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            ' The origin order is taken from the phase's own ChiaveOrdine, not from the
            ' chiaveordine request value.
            DatiOrdine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Conn, DatiFasediProduzione.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NessunaNota)
            If DatiOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & DatiFasediProduzione.ChiaveOrdine)

            GeneraWindowCreaOrdineCambioCodice_Tabella_Intestazione(Window)

            '*********************************************************************************
            Dim StringaRequest As String
            ' Server-side request values are URL-encoded here, while the fields added below are
            ' encoded in the browser when the button is clicked.
            StringaRequest = "app=" & HttpUtility.UrlEncode(Request("app"))
            StringaRequest = StringaRequest & "&page=" & HttpUtility.UrlEncode(Request("page"))
            StringaRequest = StringaRequest & "&azione=" & HttpUtility.UrlEncode(Request("azione"))
            StringaRequest = StringaRequest & "&chiaveordine=" & HttpUtility.UrlEncode(Request("chiaveordine"))
            StringaRequest = StringaRequest & "&chiavefase=" & HttpUtility.UrlEncode(Request("chiavefase"))

            'DATI PER INSERIMENTO NUOVO ORDINE
            StringaRequest = StringaRequest & "&lineaproduzione='+ encodeURIComponent($('" & Me.ClientID & "_RicercaLineaProduzione_Hidden').value)+'"
            ' The commessa parameter is sent only when MOSTRA_COMMESSA is set; otherwise
            ' CreaOrdineCambioCodice receives no commessa value.
            If MOSTRA_COMMESSA Then
                StringaRequest = StringaRequest & "&commessa='+ encodeURIComponent($('" & Me.ClientID & "_RicercaCommessa_Hidden').value)+'"
            End If
            StringaRequest = StringaRequest & "&numeroordine='+ encodeURIComponent($('" & Me.ClientID & "_TextNumeroOrdine').value)+'"
            StringaRequest = StringaRequest & "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaProdotto_Hidden').value)+'"
            StringaRequest = StringaRequest & "&magazzino='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzino_Hidden').value)+'"
            StringaRequest = StringaRequest & "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita').value)+'"
            'CALCOLO QTA DA PREL 
            StringaRequest = StringaRequest & "&qtadaprel='+ encodeURIComponent($('" & Me.ClientID & "_TextQtaDaPrel').value)+'"
            'DATA ORIDNE
            StringaRequest = StringaRequest & SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataOrdine", "dataordine")
            'DATA CONSREGNA RICHIESTA
            StringaRequest = StringaRequest & SelezionaData.SelezionaData.GetRequest(Me.ClientID, "SelDataConsegnaRichiesta", "dataconsegnarichiesta")

            GeneraUrl(StringaRequest, True, True, False)

            'TABELLA
            Tabella = New Table
            Tabella.CssClass = "PadTable"
            Tabella.Width = Unit.Percentage(100)

            Dim RigaTabella As New TableRow
            Dim CellaTabella As New TableCell
            CellaTabella.CssClass = "PadCell"

            Dim TabellaDati As New Table
            TabellaDati.CssClass = "WhiteTable"
            TabellaDati.Width = Unit.Percentage(100)
            TabellaDati.CellPadding = 2
            TabellaDati.CellSpacing = 0


            'DATI ORDINE DI ORIGINE
            '****************************************************************************************
            Riga = New TableRow
            Riga.CssClass = "HeaderRow"
            Dim HeaderCell As New TableHeaderCell
            ' Spans all five columns of the row layout below, whose widths add up to 20 + 25 + 10
            ' + 20 + 25 = 100 percent.
            HeaderCell.ColumnSpan = 5
            HeaderCell.Width = Unit.Percentage(100)
            HeaderCell.Text = Language.Translate("datiordinediorigine") 'Dati ordine di origine
            Riga.Cells.Add(HeaderCell)
            TabellaDati.Rows.Add(Riga)

            'CODICE PRODOTTO
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Text = Language.Translate("codiceprodotto") 'Codice prodotto
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.ColumnSpan = 4
            Cella.Text = DatiOrdine.CodiceProdotto & " - " & DatiOrdine.DescProd
            Riga.Cells.Add(Cella)
            TabellaDati.Rows.Add(Riga)

            'FASE DI ORIGINE
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Text = Language.Translate("faseorigine") 'Fase di origine
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.ColumnSpan = 4
            Cella.Text = DatiFaseProduzione.Codice & " - " & DatiFaseProduzione.Descrizione
            Riga.Cells.Add(Cella)
            TabellaDati.Rows.Add(Riga)

            'QTA' DA PRELEVARE
            Riga = New TableRow
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(20)
            Cella.Text = Language.Translate("quantitadaprel") 'Qta da prel
            Cella.Text = Language.Translate("quantitadaprelevare")
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            Dim TextBoxQtadaPrel As New TextBox
            TextBoxQtadaPrel.ID = "TextQtaDaPrel"
            TextBoxQtadaPrel.CssClass = "InputRedRight"
            TextBoxQtadaPrel.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');") 'Limito immissione dati
            TextBoxQtadaPrel.Width = Unit.Percentage(90)
            ' The field is prefilled from qtadaprel, so a reload that carries that parameter keeps
            ' the typed quantity.
            If Trim(Request("qtadaprel")) <> "" Then TextBoxQtadaPrel.Text = Request("qtadaprel")
            Cella.Controls.Add(TextBoxQtadaPrel)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(10)
            Riga.Cells.Add(Cella)
            ' The last three cells are empty placeholders that keep the five-column widths
            ' consistent with the other rows.
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = Unit.Percentage(20)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.Width = Unit.Percentage(25)
            Riga.Cells.Add(Cella)
            TabellaDati.Rows.Add(Riga)
            '*******************************************************************************************

            CellaTabella.Controls.Add(TabellaDati)
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            RigaTabella = New TableRow
            CellaTabella = New TableCell
            CellaTabella.CssClass = "PadCell"
            ' The body section is built with the still-open Conn, so it must run before Conn.Close
            ' further down. It also receives the same StringaRequest used by the confirm button.
            CellaTabella.Controls.Add(GeneraWindowDatiTestataOrdine_Tabella_Body(Conn, DatiOrdine, StringaRequest))
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)

            'BOTTONIERA
            RigaTabella = New TableRow
            CellaTabella = New TableCell
            CellaTabella.CssClass = "PadCell"

            TabellaDati = New Table
            TabellaDati.CssClass = "WhiteTable"
            TabellaDati.Width = Unit.Percentage(100)
            TabellaDati.CellPadding = 2
            TabellaDati.CellSpacing = 0

            Riga = New TableRow
            Cella = New TableCell
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Right
            Dim Button As New HtmlControls.HtmlInputButton
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonBlue")
            Button.Value = Language.Translate("conferma")
            ' Deactivates the key lists named for windowodpcambiocodice, then posts StringaRequest
            ' plus confirmato=true into the container2 element. The list names must match the ones
            ' registered for that window or the keys stay active.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowodpcambiocodice');DeActivateFunctionKeyList('toolwindowodpcambiocodice');AjaxExecute('" & StringaRequest & "&confermato=true" & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowodpcambiocodice');")

            Cella.Controls.Add(Button)
            Riga.Cells.Add(Cella)
            TabellaDati.Rows.Add(Riga)

            CellaTabella.Controls.Add(TabellaDati)
            RigaTabella.Cells.Add(CellaTabella)
            Tabella.Rows.Add(RigaTabella)
            Window.Controls.Add(Tabella)

            ' Normal-path close. The Finally block covers the paths where an exception skipped
            ' this line.
            Conn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds a header table with the user's icon class from Login.Icona and the translated title.
    ''' Errors are only logged, so the window can open without a header.
    ''' </summary>
    Private Sub GeneraWindowCreaOrdineCambioCodice_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim Tabella As New Table
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0

            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.Width = Unit.Pixel(60)
            Dim Icona As New HtmlGenericControl("DIV")
            Icona.Attributes.Add("Class", "IconDiv " & Login.Icona)
            Cella.Controls.Add(Icona)
            Riga.Cells.Add(Cella)
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            Cella.Text = Language.Translate("intestazionecambiocodice") 'Intestazione cambio codice 
            Riga.Cells.Add(Cella)
            Tabella.Rows.Add(Riga)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message key. A missing chiavefase gives at_chiavefaseorigine, and otherwise the
    ''' result of the general order-insert checks is returned unchanged. Any exception turns into
    ''' the er_ControllaDatiCreaOrdineCambioCodice key instead of propagating.
    ''' </summary>
    Private Function ControllaDatiCambioCodice() As String
        Try
            If Trim(Request("chiavefase")) = "" Then Return "at_chiavefaseorigine"
            Return ControllaDatiInserisciOrdine()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiCreaOrdineCambioCodice"
        End Try
    End Function

    ''' <summary>
    ''' Performs the change-code creation. Conn serves plain reads outside the transaction, and
    ''' every write goes through Conn2 with Trans. Rows created earlier in this call are read back
    ''' through Conn2 and Trans because they are not committed yet. Any exception rolls back the
    ''' whole chain, so the origin order is never closed without the new order existing.
    ''' </summary>
    Private Sub CreaOrdineCambioCodice()
        Dim Conn As New OdbcConnection
        Dim Conn2 As New OdbcConnection
        ' Starts as Nothing so the Catch rolls back only if BeginTransaction was reached; a
        ' failure while opening a connection skips the rollback.
        Dim Trans As OdbcTransaction = Nothing

        Try
            Conn.ConnectionString = Login.DBAziendaString
            Conn.Open()

            Conn2.ConnectionString = Login.DBAziendaString
            Conn2.Open()

            'Creo una transazione sulla connessione 2 e uso quella per tutte le operazioni di scrittura a catena
            Trans = Conn2.BeginTransaction()

            'Dichiarazioni
            Dim FunzioniRichieste As New PWKernel.FunzioniRichieste(Login)

            Dim DatiLineaProduzione As PWKernel.FunzioniAnagrafiche.LineaProduzione
            DatiLineaProduzione = FunzioniAnagrafiche.RecuperaLineaProduzione(Conn, Request("lineaproduzione"))

            If Trim(DatiLineaProduzione.Codice) = "" Then Throw New Exception("er_RecuperaLineaProduzione_" & Request("lineaproduzione"))

            Dim Quantita As Decimal = 0
            ' Commas are replaced with dots before parsing with FormatoDecimali, so "1,5" and
            ' "1.5" reach the parser as the same text. An empty field leaves the quantity at 0.
            If Trim(Request("quantita")) <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            Dim ChiaveComponente As Integer = 0
            ' An unparsable or non-positive value is forced to 0: "abc" gives 0, "-3" gives 0 and
            ' "12" gives 12. An empty field also stays 0.
            If Trim(Request("chiavecomponente")) <> "" Then If Integer.TryParse(Trim(Request("chiavecomponente")), ChiaveComponente) = False OrElse ChiaveComponente <= 0 Then ChiaveComponente = 0

            'Prelevo dati prodotto
            Dim DatiProdotto As PWKernel.FunzioniProdotti.Prodotto
            DatiProdotto = FunzioniProdotti.PrelevaProdotto(Conn, Request("prodotto"))
            If Trim(DatiProdotto.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & Request("prodotto"))

            'Calcolo date
            Dim DataIniz As Integer = 0
            Dim DataFine As Integer = 0
            ' DataIniz and DataFine start at 0 and are passed to the date calculation with the
            ' product, the requested delivery date and the quantity. The values they hold
            ' afterwards become the start and end dates used for the order, its component and its
            ' storage phase.
            If FunzioniOrdiniProduzione.CalcolaDataInizioFineApprovvigionamento(Conn2, Trans, Request("prodotto"), CInt(Request("dataconsegnarichiesta")), Quantita, DataIniz, DataFine) = False Then Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")

            'Inserisco testata
            Dim Chiave As Integer = FunzioniOrdiniProduzione.InserisciRigaOrdineProduzione(Conn, Conn2, Trans, Request("numeroordine"), CInt(Request("dataordine")), DatiProdotto.Codice, Request("magazzino"), CDbl(Quantita), DatiLineaProduzione.Codice, DatiLineaProduzione.Reparto, CInt(Request("dataconsegnarichiesta")), DataIniz, DataFine, Request("commessa"), , , , , , , , ChiaveComponente)
            If Chiave <= 0 Then Throw New Exception("er_InserisciRigaOrdineProduzione")

            Dim DatiNuovoOrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            DatiNuovoOrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Conn2, Trans, Chiave, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NessunaNota)
            If DatiNuovoOrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Chiave)

            ' Confirmation runs only when the newly inserted order is in the dacreare state.
            If DatiNuovoOrdineProduzione.StatoOrdine = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.dacreare Then
                Dim UsaNumLotto As Boolean = False
                If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") Then
                    ' Boolean.Parse accepts only True or False in any letter case. Any other
                    ' parameter text throws, which rolls back the new order.
                    If Boolean.Parse(ListaParametri("USANUMORDPCOMENUMLOTTO")) = True Then
                        UsaNumLotto = True
                    End If
                End If

                If FunzioniOrdiniProduzione.ConfermaOrdineProduzione(Conn2, Trans, DatiNuovoOrdineProduzione.Chiave, UsaNumLotto) = False Then Throw New Exception("er_ConfermaOrdineProduzione_" & DatiNuovoOrdineProduzione.Chiave)
            End If

            'Dati ordine origine
            Dim DatiOrdineOrigine As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            ' Here the origin order comes from the chiaveordine request value, while the form
            ' derived it from the phase. The closing step at the end acts on this order.
            DatiOrdineOrigine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Conn, CInt(Request("chiaveordine")), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NessunaNota)
            If DatiOrdineOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request("chiaveordine"))

            Dim DatiFasediProduzione As PWKernel.FunzioniOrdiniProduzione.FasediProduzione
            DatiFasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(Conn, CInt(Request("chiavefase")))
            If DatiFasediProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & Request("chiavefase"))

            Dim DatiProdotto2 As PWKernel.FunzioniProdotti.Prodotto
            ' The product of the origin phase, not the new order's product, becomes the component
            ' withdrawn by the new order.
            DatiProdotto2 = FunzioniProdotti.PrelevaProdotto(Conn, DatiFasediProduzione.CodiceProdotto)
            If Trim(DatiProdotto2.Codice) = "" Then Throw New Exception("er_PrelevaProdotto_" & DatiFasediProduzione.CodiceProdotto)


            'Preparo inserimento comp: qta da prel
            Dim QtaDaPrel As Decimal = 0
            If Trim(Request("qtadaprel")) <> "" Then QtaDaPrel = Decimal.Parse(Request("qtadaprel").Replace(",", "."), FormatoDecimali)
            ' Per-unit component quantity. For example, 50 to withdraw over an order of 200 gives
            ' 0.25 per unit. With a quantity of 0 the Decimal division throws and the Catch rolls
            ' everything back.
            Dim QtaCompUM As Decimal = QtaDaPrel / Quantita

            'Inserisco comp: qta da prel
            Dim Progr As Integer = FunzioniOrdiniProduzione.InserisciComponenteDistitaOrdineProd(Conn2, Trans, Chiave, "", 10, DatiProdotto2.Codice, DatiProdotto2.Descrizione,
                                                                                                 DatiFasediProduzione.MagazzinoPrelievo, DatiLineaProduzione.Codice,
                                                                                                 "", DataIniz, 0, QtaCompUM, DatiProdotto2.UnitaMisura, QtaDaPrel, 0, 0, "", 0, 0, "", False, 0)
            If Progr <= 0 Then Throw New Exception("er_InserisciComponenteDistitaOrdineProd_" & DatiProdotto2.Codice)


            'Inserisco fase dell'ordine stoccaggio 
            Dim DatiFaseProduzioneStoccaggio As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione
            ' The storage phase comes from the registry's default storage phase, not from the
            ' origin phase. Without a configured default the whole operation fails.
            DatiFaseProduzioneStoccaggio = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzioneDefaultStoccaggio(Conn)
            If Trim(DatiFaseProduzioneStoccaggio.Codice) = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzioneDefaultStoccaggio")

            ' The storage phase takes the default phase's plant and tool and the line and
            ' department of the order, and moves stock from the origin phase's withdrawal
            ' warehouse to the magazzino in the request. It also carries the same ChiaveComponente
            ' passed to the order header.
            Dim ChiaveFase As Integer = FunzioniOrdiniProduzione.InserisciFaseDiProduzione(Conn2, Trans, Chiave, DatiFaseProduzioneStoccaggio.Codice, DatiProdotto2.Codice, DatiProdotto.UnitaMisura, CDbl(Quantita), "", ChiaveComponente, "", DatiFaseProduzioneStoccaggio.Impianto, DatiFaseProduzioneStoccaggio.CodiceAttrezzo, 0, 0, False, DatiLineaProduzione.Codice, DatiLineaProduzione.Reparto, DataIniz, DataFine, DatiFasediProduzione.MagazzinoPrelievo, Request("magazzino"), DatiFaseProduzioneStoccaggio.SoggettaRilevazione)
            If ChiaveFase <= 0 Then Throw New Exception("er_InserisciFaseDiProduzione")

            'Verifico se l'ordine collegato alla fase origine è un ordine vendita.
            'In tal caso, devo eseguire questi inserimenti:
            'riga ordine acq = riga ordine acq vendita = rich riga ordin acquisto vendita
            '________________________________________________________________________________________________________________________________

            'Verifico se ordine vendita
            Dim DatiRigaOrdVendita As PWKernel.FunzioniOrdiniVendita.RigaOrdine

            ' A key of 0 or less means the origin order has no sales-order line, and the lot and
            ' request linking below is skipped entirely.
            DatiRigaOrdVendita = FunzioniOrdiniVendita.RecuperaRigaOrdineVenditaDaOrdineProduzione(Conn, DatiOrdineOrigine.Chiave, False)

            If DatiRigaOrdVendita.Chiave > 0 Then
                'Verifico se è prevista la gestione dell'iter (procedura coinvolta)
                Dim ParamProdotto As PWKernel.FunzioniProdotti.ParametriControlloQualita
                ParamProdotto = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Conn, DatiProdotto.Codice)

                'Se il prodotto prevede il controllo in produzione, allore collego il lotto di produzione all'entità dell'ordine vendita
                '******************************************************************************
                If (ParamProdotto.Chiave >= 0 AndAlso ParamProdotto.creaLottoConOrdPro) OrElse (ParamProdotto.ControlloQualita_InProduzione <> PWKernel.FunzioniControlloQualita.PianoIspezione.nessuno AndAlso Trim(ParamProdotto.fasiSoggACoInProd) <> "") Then
                    'Aggiorno lotto inserito con tipo entità dell'ordine vendita = cliente e codice elemento = codice dell'ordine vendita
                    '----------------------------------------------------------------------------------------------
                    Dim DatiTestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(Conn2, Trans, DatiProdotto.Codice, PWKernel.FunzioniControlloQualita.TipoLotto.produzione, Request("numeroordine"))
                    If DatiTestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno_Produzione_" & DatiProdotto.Codice & "_" & Request("numeroordine"))

                    ' Writes the sales line's customer code into CODICEELEMENTO of the lot row
                    ' with this CHIAVE. Any result other than 1 aborts and rolls back.
                    If Utility.SetFlag(Conn2, Trans, "dt_lotti_head", DatiRigaOrdVendita.CodiceCliente, "CODICEELEMENTO", New StringCollection From {"CHIAVE = " & DatiTestataLotto.Chiave}) <> 1 Then Throw New Exception("er_UPDATE_ELEMENTO_LOTTO_" & DatiTestataLotto.Chiave)
                End If

                'Dichiarazioni
                'Inserisco le richieste sulla riga ordine acq produzione
                'Recupero richieste da legare all'ordine di produzione (dall'entità dell'ordine vendita: riga ordine clie = riga)
                Dim ListaRichieste As ArrayList = FunzioniRichieste.RecuperaRichiesteDaChiaveRigaOrdineRichiesta(Conn2, Trans, TelnoVan.TelnoVan.TipoOrdine.Vendita, DatiRigaOrdVendita.Chiave)
                ' Nothing is treated as a failure, while an empty list simply skips the loop and
                ' leaves no request links.
                If ListaRichieste Is Nothing Then Throw New Exception("er_RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine_Vendita_" & DatiRigaOrdVendita.Chiave)

                For Each Richiesta As PWKernel.FunzioniRichieste.Richiesta In ListaRichieste
                    Dim QtaRichiesta As Double = 0
                    ' Each request of the sales line is linked to the new order as a
                    ' production-purchase order type, with a quantity of 0 and the chosen line.
                    If FunzioniRichieste.InserisciRichiesteRigheOrdiniLegami(Conn2, Trans, Richiesta.Chiave, Chiave, TelnoVan.TelnoVan.TipoOrdine.AcquistoProduzione, 0, QtaRichiesta, DatiLineaProduzione.Codice) = False Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_" & Richiesta.Chiave)
                Next
            End If

            'Salda ordine origine
            If FunzioniOrdiniProduzione.SaldaOrdineProduzione(Conn, Conn2, Trans, DatiOrdineOrigine.Chiave) = False Then Throw New Exception("er_SaldaOrdineProduzione_" & DatiOrdineOrigine.Chiave)

            ' Connections are closed right after the commit, before the page navigation below. The
            ' Finally block then finds them already closed.
            Trans.Commit()
            Conn2.Close()
            Conn.Close()
            VaiSchedaOrdine("")

            Dim Script As New HtmlGenericControl("SCRIPT")
            ' Navigation goes to page 6 for the new order's key, on the dettagli tab, opened in
            ' view mode via the tab-change script.
            Dim StringaRequest As String = "app=" & HttpUtility.UrlEncode(Request("app"))
            StringaRequest &= "&page=6"
            StringaRequest &= "&chiaveordine=" & Chiave
            StringaRequest &= "&tab=dettagli"

            GeneraUrl(StringaRequest, False, False, False)
            Script.InnerHtml = Utility.CreaScriptCambioTab("default.aspx?" & StringaRequest & "&modalitascheda=visualizza")
            Controls.Add(Script)
        Catch ex As Exception
            ' Rolls back every write on Conn2, then reopens the form with the er_inserisciordine
            ' key.
            If Not Trans Is Nothing Then Trans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiWindowCreaOrdineCambioCodice("er_inserisciordine")
        Finally
            If Conn2.State <> ConnectionState.Closed Then
                Conn2.Close()
            End If
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the change-code form into container2 with Informazioni passed as the informazioni
    ''' parameter. Only app, page, azione, chiaveordine and chiavefase are carried over, so fields
    ''' such as qtadaprel come back empty on the reloaded form.
    ''' </summary>
    Private Sub VaiWindowCreaOrdineCambioCodice(ByVal Informazioni As String)
        Try
            Dim Script As New HtmlGenericControl("SCRIPT")

            Dim StringaRequest As String = "app=" & HttpUtility.UrlEncode(Request("app"))
            StringaRequest &= "&page=" & HttpUtility.UrlEncode(Request("page"))
            StringaRequest &= "&azione=" & HttpUtility.UrlEncode(Request("azione"))
            StringaRequest &= "&informazioni=" & Informazioni
            StringaRequest &= "&chiaveordine=" & HttpUtility.UrlEncode(Request("chiaveordine"))
            StringaRequest &= "&chiavefase=" & HttpUtility.UrlEncode(Request("chiavefase"))
            GeneraUrl(StringaRequest, True, True, False)
            ' The script runs AjaxExecute as soon as it is rendered, so adding it to Controls is
            ' enough to trigger the reload.
            Script.InnerHtml = "AjaxExecute('" & StringaRequest & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"

            Me.Controls.Add(Script)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Sub"

    ''' <summary>
    ''' Opens a 500 by 150 window for editing a product description inside container2, with the form
    ''' built by its own table routine. It registers keyboard handling so Enter presses the
    ''' control's ButtonConferma. Errors are logged and the window is simply not shown.
    ''' </summary>
    Private Sub GeneraWindowModificaDescrizioneProdotto()
        Try
            Dim Window As New WebWindow.WebWindow(Login, "windowmoddescprod", True, Request("container2"))
            Window.Title = Language.Translate("modificadescrizioneprodotto") 'Modifica descrizione prodotto"
            Window.Width = 500
            Window.Height = 150
            ' The close handler deactivates the same two key-list names registered below,
            ' windowmoddescprod and toolwindowmoddescprod. Renaming one side leaves the lists
            ' active after closing.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowmoddescprod');DeActivateFunctionKeyList('toolwindowmoddescprod');"

            GeneraWindowModificaDescrizioneProdotto_Tabella(Window)
            Me.Controls.Add(Window)

            Dim ActionListEnter As New KeyboardManager.KeyboardButtonsListAction
            ' Enter targets the client id built from this control's ClientID and ButtonConferma,
            ' so the confirm button in the window must keep the ID ButtonConferma.
            ActionListEnter.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManage As New KeyboardManager(Login, ActionListEnter, "windowmoddescprod")
            Me.Controls.Add(KeyboardManage)

            ' The function-key list is registered empty, so the tool window has no function keys
            ' bound.
            Dim KeyboardTool As New KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowmoddescprod")
            Me.Controls.Add(KeyboardTool)

            'Ricerca qta magazzino
            Dim HTML_Ricerca As New HtmlGenericControl("DIV")
            HTML_Ricerca.ID = "Container4"
            Me.Controls.Add(HTML_Ricerca)

            HTML_Ricerca = New HtmlGenericControl("DIV")
            HTML_Ricerca.ID = "Container5"
            Me.Controls.Add(HTML_Ricerca)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
