' Handles proforma invoice actions driven by request fields: turning a transport document (DDT)
' into a new proforma, copying a proforma, creating an empty one, editing a header, and building
' yes/no confirmation windows. Each action parses its optional request fields, using 0 or False
' when they are blank. The actions that write open ODBC connections and group their writes in one
' transaction. They create or copy the header (and, for a DDT, one row per DDT row), then set the
' proforma number counter, commit, and redirect to a form. Any exception is logged and the
' transaction rolled back, and Finally closes whatever connection is still open. The confirmation
' windows post the same app and page back through AjaxExecute, adding confermato=true or
' confermato=false.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports PWKernel
Imports ControlliGrafici
Imports WebWindow

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    'Oggetti

    'Funzioni per il formato dei numeri

    Private Sub TrasformaDDTTrasportoInProforma()
        ' Connessione serves the reads that run outside the transaction (causale, DDT header and
        ' rows, products, prices, VAT). Connessione2 owns Transazione, which every write goes
        ' through. Both use the same company database string.
        Dim Connessione As New Odbc.OdbcConnection
        Dim Connessione2 As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing

        Try
            Dim FunzioniMagazzino As New PWKernel.FunzioniMagazzino(Login)
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Connessione2.ConnectionString = Login.DBAziendaString
            Connessione2.Open()
            ' The transaction begins before any request field is parsed, so a malformed field
            ' throws into the Catch and is rolled back with nothing written.
            Transazione = Connessione2.BeginTransaction

            Dim IndirizzoAlternativo As String = Request("indirizzoalternativo") & ""
            Dim ContattoRifFatturazione As Integer = 0
            ' A blank or whitespace-only value leaves 0. A non-numeric value makes CInt throw,
            ' which aborts the whole conversion.
            If (Request("contattoriffatturazione") & "").Trim <> "" Then ContattoRifFatturazione = CInt(Request("contattoriffatturazione"))
            Dim ContattoRifSpedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim <> "" Then ContattoRifSpedizione = CInt(Request("contattorifspedizione"))
            Dim EsenzioneIva As Integer = 0
            ' Only a value that is exactly empty is skipped here, because this test does no Trim.
            ' Any other text goes to Integer.Parse.
            If Request("esenzioneiva") & "" <> "" Then EsenzioneIva = Integer.Parse(Request("esenzioneiva") & "")

            Dim ScontoPagamento As Decimal = 0
            ' Commas become dots before parsing with FormatoDecimali, so "2,5" is passed as "2.5".
            ' A blank field keeps 0.
            If (Request("scontopagamento") & "").Trim <> "" Then ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim Cambio As Decimal = 0
            If (Request("cambio") & "").Trim <> "" Then Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)
            Dim TrasferisciNote As Boolean = False
            ' Boolean.Parse accepts only "True" or "False" in any letter case. A value such as "1"
            ' or "on" throws and aborts the conversion.
            If (Request("trasfnote") & "").Trim <> "" Then TrasferisciNote = Boolean.Parse(Request("trasfnote") & "")

            'recupero la causale e vedo il tipo
            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(Connessione, Request("causale"))
            ' An empty Codice means the causale lookup failed. The error text carries the
            ' requested code so the log shows which one.
            If CausaleVendita.Codice = "" Then Throw New Exception("ER_RecuperaCausaleVendita_" & Request("causale"))

            Dim TestataDDT As FunzioniDDTTrasporto.TestataDDTTrasporto = FunzioniDDTTrasporto.RecuperaTestataDDTTrasporto(Connessione, CInt(Request("chiaveddt")))
            ' A returned key of zero or less is treated as "DDT not found". From here on the
            ' header's own Chiave is used, not the raw request value.
            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTTrasporto_" & Request("chiaveddt"))


            ' The header is written through the transaction using the causale code as loaded from
            ' the database. It is tagged with TipoDDT.FATTURATRASPORTO and the source DDT key,
            ' which links the proforma to its transport document. The note-transfer flag from the
            ' request is passed through only here.
            Dim ChiaveFattura As Integer = FunzioniFattureProforma.CreaTestataFatturaProforma(Connessione2, Transazione, Request("numerofattura"), CInt(Request("datafattura")), _
                                                                                Request("intestatario"), IndirizzoAlternativo, CausaleVendita.Codice, Request("modalitapagamento") & "", Request("valuta") & "", _
                                                                                Cambio, Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", Request("modalitaconsegna") & "", _
                                                                                Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIva, _
                                                                                Request("bancaappoggio") & "", Request("originemerce") & "", ScontoPagamento, Request("bancacliente") & "", (Request("tempiconsegna") & "").Trim, 0, _
                                                                                TrasferisciNote, CInt((Request("datadecorrenza") & "").Trim), 0, 0, TelnoVan.TelnoVan.TipoDDT.FATTURATRASPORTO, TestataDDT.Chiave)
            If ChiaveFattura <= 0 Then Throw New Exception("er_CreaTestataFatturaProforma")

            'Cerco l'intestatario o il cliente fatturazione
            Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(Connessione, Request("intestatario"), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.NON_GESTIRE_DESTINAZIONE_MERCE, False, False, False, False, False)
            ' The holder is loaded with NON_GESTIRE_DESTINAZIONE_MERCE. A blank Codice means the
            ' holder was not found.
            If (AnagraficaElementi.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Request("intestatario"))
            ' The billing customer takes over from the holder when it is set. For example, holder
            ' "C001" with billing customer "C900" gives ClienteReale "C900", while a blank
            ' ClienteFatturazione gives "C001". ClienteReale is passed to both pricing and row
            ' insertion.
            Dim ClienteReale As String = AnagraficaElementi.ClienteFatturazione : If ClienteReale = "" Then ClienteReale = AnagraficaElementi.Codice

            'A questo punto posso creare le righe
            Dim Prodotto As New FunzioniProdotti.Prodotto
            ' Products are cached by code, so each distinct product is read from the database once
            ' per conversion, even when several DDT rows share it.
            Dim ProdottiVS As New Dictionary(Of String, FunzioniProdotti.Prodotto)
            Dim ElencoRigheVendita As ArrayList = FunzioniDDTTrasporto.RecuperaRigheDDTTrasporto(Connessione, TestataDDT.Chiave, True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.NESSUNA, "")
            ' Only Nothing aborts the conversion. An empty list still produces a header with no
            ' rows, whose totals are then recalculated.
            If ElencoRigheVendita Is Nothing Then Throw New Exception("er_RecuperaRigheDDTTrasporto_" & TestataDDT.Chiave)

            ' These two values are reused across loop passes. Non-product rows reset them to ""
            ' and -1, so a spese or extra row never inherits the previous product's origin.
            Dim ProvenienzaOrigine As String = ""
            Dim OriginePreferenziale As FunzioniProdotti.OriginePreferenziale = -1
            For Each RigaVendita As FunzioniDDTTrasporto.RigaDDT In ElencoRigheVendita

                ' On a cache hit, TryGetValue replaces Prodotto with the cached instance. On a
                ' miss, the product is loaded, checked for a blank code and added under the DDT
                ' row's product code.
                If Not ProdottiVS.TryGetValue(RigaVendita.Prodotto, Prodotto) Then
                    Prodotto = FunzioniProdotti.PrelevaProdotto(Connessione, RigaVendita.Prodotto, False, False)
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaVendita.Prodotto)

                    ProdottiVS.Add(RigaVendita.Prodotto, Prodotto)
                End If

                ' Listino starts as a blank bracket. In actual-consumption mode only
                ' PrezzoUnitario is filled in, so Sconto1 to Sconto3 keep their default values on
                ' the inserted row.
                Dim Listino As New FunzioniListini.Scaglione
                'I consumi effettivi valorizzano gli importi al costo e non piu a listino
                Dim ConsumiEffettivi As Boolean
                ' A missing or blank CONSUMIEFFETTIVI parameter means False. Any value other than
                ' True or False makes Boolean.Parse throw and rolls back everything.
                If ListaParametri.ContainsKey("CONSUMIEFFETTIVI") AndAlso (ListaParametri("CONSUMIEFFETTIVI") & "").Trim <> "" Then
                    ConsumiEffettivi = Boolean.Parse(ListaParametri("CONSUMIEFFETTIVI"))
                Else
                    ConsumiEffettivi = False
                End If
                If ConsumiEffettivi Then
                    ' The cost comes from the DDT header's origin warehouse at the invoice date.
                    ' The price-list branch below uses the row's own origin warehouse instead.
                    Listino.PrezzoUnitario = FunzioniProdotti.RecuperaLastCostoUnitario(Connessione, Prodotto.Codice, TestataDDT.MagazzinoOrigine, CInt(Request("datafattura")))
                Else
                    ' The bracket is chosen for the row quantity at the invoice date and currency.
                    ' The search also uses the holder, the real billing customer, the holder's
                    ' category, consortium and association, the row warehouse and the product's
                    ' unit of measure.
                    Listino = FunzioniListini.RecuperaScaglioneValiditaAl(Connessione, Nothing, Prodotto, CInt(Request("datafattura")), RigaVendita.Quantita, Request("valuta"), _
                                                                                                 AnagraficaElementi.Tipo, TelnoVan.TelnoVan.TipoOrdine.ORDINECLIENTE, AnagraficaElementi.Codice, ClienteReale, AnagraficaElementi.CategoriaAppartenenza, AnagraficaElementi.Consorzio, AnagraficaElementi.Associazione, "", False, "", RigaVendita.MagazzinoOrigine, Prodotto.UnitaMisura, 0)
                End If

                'Recupero l'aliquota corretta
                Dim Assoggettamento As FunzioniAnagrafiche.AssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(Connessione, AnagraficaElementi.Codice, Prodotto.Codice, "", 0, False, PWKernel.FunzioniAnagrafiche.TipoCausale.CLIENTE)
                ' The VAT treatment depends on the holder and the product, using the customer
                ' causale type. A blank code aborts, because no row may be inserted without a VAT
                ' code.
                If (Assoggettamento.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoIva_" & Prodotto.Codice)

                'recupero la provenienza e l'origine preferenziale di tutte le righe prodotto ad esclusione delle spese ed extra
                If RigaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RIGA_PRODOTTO Then
                    'Cerco l'origine delle righe inserite
                    If Not FunzioniAnagrafiche.RecuperaMadeInOriPrefEU(Connessione, RigaVendita.Prodotto, ProvenienzaOrigine, OriginePreferenziale) Then Throw New Exception("er_RecuperaMadeInOriPrefEU_" & RigaVendita.Prodotto)
                Else
                    ' Reached for spese and extra rows: they are inserted with no origin data.
                    ProvenienzaOrigine = ""
                    OriginePreferenziale = -1
                End If


                ' Each row is written through the transaction using the key of the header created
                ' above. The row takes its quantity, weight and description from the DDT row,
                ' prices and discounts from Listino, and the header's payment discount on every
                ' row.
                Dim ChiaveRigaProforma As Integer = FunzioniFattureProforma.InserisciRigaFatturaProforma(Connessione2, Transazione, Connessione, ChiaveFattura, Request("numerofattura"), CInt(Request("datafattura")), 0, 0, CausaleVendita.Codice, AnagraficaElementi.Codice, ClienteReale, Request("valuta"), Cambio, 0, _
                                                                                                         Prodotto.TipoProdotto, RigaVendita.TipoRiga, Prodotto.Codice, Prodotto.UnitaMisura, RigaVendita.Quantita, Listino.PrezzoUnitario, Listino.Sconto1, Listino.Sconto2, Listino.Sconto3, 0, 0, _
                                                                                                         0, 0, 0, 0, 0, "", 0, Assoggettamento.Codice, RigaVendita.Peso, 0, "", False, False, False, True, _
                                                                                                         RigaVendita.DescProdotto, "", "", "", False, Prodotto.UnitaMisura, RigaVendita.Quantita, Listino.PrezzoUnitario, 0, 0, ScontoPagamento, _
                                                                                                         ProvenienzaOrigine, OriginePreferenziale)
                ' One failed row rolls back the header and every row already inserted.
                If ChiaveRigaProforma <= 0 Then Throw New Exception("er_InserisciRigaFatturaProforma")
            Next

            'aggiorno la testata forzando il ricalcolo dei totali richiesto dall'utente
            If Not FunzioniFattureProforma.AggiornaTestataFatturaProforma(Connessione2, Transazione, Connessione, ChiaveFattura, True, True) Then Throw New Exception("er_AggiornaTestataFatturaProforma_" & ChiaveFattura)
            ' The numerator configuration for the "FATPRO" document code is read inside the
            ' transaction for this causale, and the first of the returned values is taken.
            Dim ElencoNumeratori As ArrayList = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(Connessione2, Transazione, "FATPRO", PWKernel.FunzioniAnagrafiche.TipoCausale.CLIENTE, CausaleVendita.TipoCausale, CausaleVendita.Codice).Values(0)
            ' An empty numerator list aborts. Otherwise the counter that follows is set for the
            ' year in the first four characters of datafattura, so "20240315" gives 2024.
            If ElencoNumeratori.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_FATPRO")

            'Setto il nuovo numeratore
            If Not FunzioniFattureProforma.SettaContatoreNumeroFatturaProforma(Connessione2, Transazione, Request("numerofattura"), CInt(Request("datafattura").ToString.Substring(0, 4)), ElencoNumeratori) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")

            ' The commit happens only after the header, all rows, the recalculated totals and the
            ' counter have succeeded. Closing both connections here lets Finally skip them.
            Transazione.Commit()
            Connessione2.Close()
            Connessione.Close()
            ' The DDT form is redisplayed with an empty message code. The script below then opens
            ' the new proforma, which is added only after the commit, so it never points at an
            ' invoice that was rolled back.
            VaiSchedaDDTTrasporto("")

            'Se non ho fatto le exception genero il codice di accodel e apro una nuova scheda
            Dim AccodaScriptNuovaFattura As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The parameter string is sent to page 9 with the new invoice key, and GeneraUrl
            ' receives it before it goes into the tab-change script.
            Dim ParametriNuovaFattura As String = "app=" & Request("app")
            ParametriNuovaFattura &= "&page=9"
            ParametriNuovaFattura &= "&chiavefattura=" & ChiaveFattura
            GeneraUrl(ParametriNuovaFattura, True, False, False)
            AccodaScriptNuovaFattura.InnerHtml = Utility.CreaScriptCambioTab("default.aspx?" & ParametriNuovaFattura, "")
            ' Adding the SCRIPT element to this control's Controls sends it to the browser
            ' together with the redirect output.
            Me.Controls.Add(AccodaScriptNuovaFattura)

        Catch ex As Exception
            ' The error is logged first. The rollback runs only if BeginTransaction was reached,
            ' and the user goes back to the DDT form with the er_creaddttra message.
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
            VaiSchedaDDTTrasporto("er_creaddttra")
        Finally
            ' Finally closes whichever connection is still open, which covers every error path,
            ' including a failure while opening.
            If Connessione2.State <> ConnectionState.Closed Then Connessione2.Close()
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Shows a 300x100 question window asking whether to move to the proforma form. Yes and No post
    ''' back the same app and page with azione=richiestapassaggioascheda and the invoice key, and
    ''' differ only in the confermato flag. The response goes to the container named in container2.
    ''' Errors are only logged, so on failure no window appears.
    ''' </summary>
    Private Sub GeneraWindowRichiestaPassaggioAScheda_NuovaProformaDaOfferta(ByVal ChiaveFattura As Integer)
        Try
            Dim Window As New WebWindow.QuestionWindow(Login, "windowrichiestapassaggioascheda")
            Window.Width = 300
            Window.Height = 100

            ' When a key is missing from Language, the key itself is shown as the text, here and
            ' for the message below.
            If Language.ContainsKey("richiestapassaggioascheda") Then Window.Title = Language("richiestapassaggioascheda") Else Window.Title = "richiestapassaggioascheda"

            If Language.ContainsKey("domandarichiestapassaggioascheda") Then
                ' The text is appended to whatever Message already holds, not assigned over it.
                Window.Message &= Language("domandarichiestapassaggioascheda")
            Else
                Window.Message &= "domandarichiestapassaggioascheda"
            End If

            Dim ParameterList As String = "" : ParameterList = "app=" & Request("app") : ParameterList &= "&page=" & Request("page")
            ParameterList &= "&azione=" & "richiestapassaggioascheda" : ParameterList &= "&chiavefattura=" & ChiaveFattura

            GeneraUrl(ParameterList, False, False, False)

            ' JavaScriptStringEncode escapes quotes and backslashes, so request values cannot end
            ' the single-quoted JavaScript literals early. The confermato suffix is appended after
            ' encoding.
            Dim ParametriScript As String = System.Web.HttpUtility.JavaScriptStringEncode(ParameterList)
            Dim ContenitoreScript As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            Window.ActionOnYes = "AjaxExecute('" + ParametriScript + "&confermato=true','" & ContenitoreScript & "','POST');"
            Window.ActionOnNo = "AjaxExecute('" + ParametriScript + "&confermato=false','" & ContenitoreScript & "','POST');"

            Me.Controls.Add(Window)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the proforma given by chiavefattura into a new proforma. The new one takes its
    ''' number, date and header fields from the request, and the note-transfer flag is fixed to
    ''' False. The copy runs through the transaction on Connessione2, with Connessione also passed
    ''' in. The number counter is then set in the same transaction and everything is committed
    ''' together. On success the form of the new proforma opens. On failure the error is logged and
    ''' the work rolled back.
    ''' </summary>
    Private Sub CopiaFatturaProforma()
        Dim Connessione As New Odbc.OdbcConnection
        Dim Connessione2 As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Connessione2.ConnectionString = Login.DBAziendaString
            Connessione2.Open()
            Transazione = Connessione2.BeginTransaction
            Dim IndirizzoAlternativo As String = Request("indirizzoalternativo") & ""
            Dim ContattoRifFatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim <> "" Then ContattoRifFatturazione = CInt(Request("contattoriffatturazione"))
            Dim ContattoRifSpedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim <> "" Then ContattoRifSpedizione = CInt(Request("contattorifspedizione"))
            Dim EsenzioneIva As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then EsenzioneIva = Integer.Parse(Request("esenzioneiva") & "")

            Dim ScontoPagamento As Decimal = 0
            If (Request("scontopagamento") & "").Trim <> "" Then ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim Cambio As Decimal = 0
            If (Request("cambio") & "").Trim <> "" Then Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)

            ' chiavefattura is trimmed before CInt. The copy receives the raw causale from the
            ' request, and that causale is only checked against the database after the copy
            ' exists; if it is unknown, the rollback removes the copy.
            Dim ChiaveFattura As Integer = FunzioniFattureProforma.CopiaFatturaProforma(Connessione2, Transazione, Connessione, CInt((Request("chiavefattura") & "").Trim), _
                                                                                Request("numerofattura"), CInt(Request("datafattura")), Request("intestatario"), IndirizzoAlternativo, Request("causale") & "", Request("modalitapagamento") & "", _
                                                                                Request("valuta") & "", Cambio, Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", Request("modalitaconsegna") & "", _
                                                                                Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIva, _
                                                                                Request("bancaappoggio") & "", Request("originemerce") & "", ScontoPagamento, Request("bancacliente") & "", (Request("tempiconsegna") & "").Trim, 0, _
                                                                                False, CInt((Request("datadecorrenza") & "").Trim))
            If ChiaveFattura <= 0 Then Throw New Exception("er_CopiaFatturaProforma")

            'bisogna decidere quale numeratore (se esiste piu di uno) usare per impostare il numero d'ordine del cliente
            Dim CausaleVendita As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(Connessione, Request("causale"))
            If CausaleVendita.Codice = "" Then Throw New Exception("ER_RecuperaCausaleVendita_" & Request("causale"))

            ' Here the numerator configuration is read on Connessione, outside the transaction,
            ' while the counter update below still goes through Transazione.
            Dim ElencoNumeratori As ArrayList = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(Connessione, "FATPRO", PWKernel.FunzioniAnagrafiche.TipoCausale.CLIENTE, CausaleVendita.TipoCausale, CausaleVendita.Codice).Values(0)
            ' The year for the counter comes from the first four characters of datafattura, as in
            ' the other creation paths.
            If ElencoNumeratori.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_FATPRO")

            'Setto il nuovo numeratore
            If Not FunzioniFattureProforma.SettaContatoreNumeroFatturaProforma(Connessione2, Transazione, Request("numerofattura"), CInt(Request("datafattura").ToString.Substring(0, 4)), ElencoNumeratori) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")

            ' The commit covers both the copy and the counter, so a counter failure never leaves a
            ' copied proforma behind.
            Transazione.Commit()
            Connessione2.Close()
            Connessione.Close()
            ' The key of the new copy, not the source key, is passed as text to open its form.
            VaiSchedaFatturaProforma("", CStr(ChiaveFattura))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
        Finally
            If Connessione2.State <> ConnectionState.Closed Then Connessione2.Close()
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Creates an empty proforma header with no rows, using TipoDDT.NESSUNO and source key 0, so it
    ''' is not linked to any transport document. One connection owns the transaction, and the
    ''' causale and numerator reads also go through it. The header and the counter are therefore
    ''' committed or rolled back together.
    ''' </summary>
    Private Sub CreaFatturaProforma()
        Dim Connessione As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Transazione = Connessione.BeginTransaction
            Dim IndirizzoAlternativo As String = Request("indirizzoalternativo") & ""
            Dim ContattoRifFatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim <> "" Then ContattoRifFatturazione = CInt(Request("contattoriffatturazione"))
            Dim ContattoRifSpedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim <> "" Then ContattoRifSpedizione = CInt(Request("contattorifspedizione"))
            Dim EsenzioneIva As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then EsenzioneIva = Integer.Parse(Request("esenzioneiva") & "")
            Dim ScontoPagamento As Decimal = 0
            If (Request("scontopagamento") & "").Trim <> "" Then ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim Cambio As Decimal = 0
            If (Request("cambio") & "").Trim <> "" Then Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)

            ' The raw causale from the request is stored in the header before it is validated.
            Dim ChiaveFattura As Integer = FunzioniFattureProforma.CreaTestataFatturaProforma(Connessione, Transazione, Request("numerofattura"), CInt(Request("datafattura")), Request("intestatario"), IndirizzoAlternativo, Request("causale") & "", Request("modalitapagamento") & "", Request("valuta") & "", _
                                                                                Cambio, Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", Request("modalitaconsegna") & "", _
                                                                                Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIva, _
                                                                                Request("bancaappoggio") & "", Request("originemerce") & "", ScontoPagamento, Request("bancacliente") & "", (Request("tempiconsegna") & "").Trim, 0, _
                                                                                False, CInt((Request("datadecorrenza") & "").Trim), 0, 0, TelnoVan.TelnoVan.TipoDDT.NESSUNO, 0)
            If ChiaveFattura <= 0 Then Throw New Exception("er_CreaTestataFatturaProforma")

            'bisogna decidere quale numeratore (se esiste piu di uno) usare per impostare il numero d'ordine del cliente
            Dim CausaleVendita As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(Connessione, Transazione, Request("causale"))
            ' An unknown causale is detected only after the header was written, and the rollback
            ' in the Catch removes that header.
            If CausaleVendita.Codice = "" Then Throw New Exception("ER_RecuperaCausaleVendita_" & Request("causale"))

            Dim ElencoNumeratori As ArrayList = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(Connessione, Transazione, "FATPRO", PWKernel.FunzioniAnagrafiche.TipoCausale.CLIENTE, CausaleVendita.TipoCausale, CausaleVendita.Codice).Values(0)
            If ElencoNumeratori.Count <= 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_FATPRO")

            'Setto il nuovo numeratore
            If Not FunzioniFattureProforma.SettaContatoreNumeroFatturaProforma(Connessione, Transazione, Request("numerofattura"), CInt(Request("datafattura").ToString.Substring(0, 4)), ElencoNumeratori) Then Throw New Exception("er_SettaContatoreNumeroOrdineVendita")

            Transazione.Commit()
            Connessione.Close()
            ' The form opens on the new header's key, which is converted to text.
            VaiSchedaFatturaProforma("", CStr(ChiaveFattura))
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Updates an existing proforma header from the request fields, including packages, pallets and
    ''' weights, which the creation paths do not set. It opens no connection or transaction itself
    ''' and passes only values. The result is shown on the proforma form as ok_modificatestata or
    ''' er_modificatestata.
    ''' </summary>
    Private Sub ModificaTestataProforma()
        Try
            Dim IndirizzoAlternativo As String = Request("indirizzoalternativo") & ""
            Dim Colli As Integer = 0
            ' A blank field keeps 0. Integer.Parse accepts surrounding spaces but throws on any
            ' other non-digit text, which ends in er_modificatestata.
            If (Request("colli") & "").Trim <> "" Then Colli = Integer.Parse(Request("colli"))
            Dim Palletts As Integer = 0
            If (Request("pallet") & "").Trim <> "" Then Palletts = Integer.Parse(Request("pallet"))
            Dim PesoNetto As Decimal = 0
            If (Request("pesonetto") & "").Trim <> "" Then PesoNetto = Decimal.Parse(Request("pesonetto").Replace(",", "."), FormatoDecimali)
            Dim PesoLordo As Decimal = 0
            If (Request("pesolordo") & "").Trim <> "" Then PesoLordo = Decimal.Parse(Request("pesolordo").Replace(",", "."), FormatoDecimali)
            Dim PesoPallet As Decimal = 0
            If (Request("pesopallet") & "").Trim <> "" Then PesoPallet = Decimal.Parse(Request("pesopallet").Replace(",", "."), FormatoDecimali)
            Dim ContattoRifFatturazione As Integer = 0
            If (Request("contattoriffatturazione") & "").Trim <> "" Then ContattoRifFatturazione = CInt(Request("contattoriffatturazione"))
            Dim ContattoRifSpedizione As Integer = 0
            If (Request("contattorifspedizione") & "").Trim <> "" Then ContattoRifSpedizione = CInt(Request("contattorifspedizione"))
            Dim EsenzioneIva As Integer = 0
            If Request("esenzioneiva") & "" <> "" Then EsenzioneIva = Integer.Parse(Request("esenzioneiva") & "")
            Dim ScontoPagamento As Decimal = 0
            If (Request("scontopagamento") & "").Trim <> "" Then ScontoPagamento = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
            Dim Cambio As Decimal = 0
            If (Request("cambio") & "").Trim <> "" Then Cambio = Decimal.Parse(Request("cambio").Replace(",", "."), FormatoDecimali)

            ' chiavefattura and datafattura are required: CInt throws on non-numeric text. A False
            ' result is turned into an exception so that both failure kinds share one error
            ' message.
            If Not FunzioniFattureProforma.ModificaTestataFatturaProforma(CInt(Request("chiavefattura")), Request("numerofattura"), CInt(Request("datafattura")), Request("causale"), Request("valuta"), _
                                                                      Cambio, IndirizzoAlternativo, Request("modalitapagamento"), Request("aspettoesterioredeibeni1") & "", Request("aspettoesterioredeibeni2") & "", _
                                                                      Request("modalitaconsegna") & "", Request("modalitaspedizione") & "", Request("vettore") & "", Request("vettore2") & "", Colli, Palletts, _
                                                                      PesoNetto, PesoLordo, PesoPallet, ContattoRifFatturazione, ContattoRifSpedizione, EsenzioneIva, Request("bancaappoggio") & "", _
                                                                      Request("originemerce") & "", ScontoPagamento, Request("bancacliente") & "", (Request("tempiconsegna") & "").Trim, CInt((Request("datadecorrenza") & "").Trim)) Then
                Throw New Exception("er_ModificaTestataFatturaProforma")
            End If
            ' Success redisplays the form with a message code and an empty key argument.
            VaiSchedaFatturaProforma("ok_modificatestata", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFatturaProforma("er_modificatestata", "")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the user to confirm cancelling a proforma, but only when no other session holds its
    ''' lock. Otherwise the lock-information window is shown instead. Yes and No post back the
    ''' current app, page and azione, adding confermato=true or confermato=false.
    ''' </summary>
    Private Sub GeneraWindowEliminaFatturaProforma()
        Try
            Dim RecordLock As New TelnoVan.TelnoVan.RecordLock
            ' The call is made in "modifica" mode, and RecordLock is then read to learn whether
            ' the invoice is locked and by whom.
            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = FunzioniFattureProforma.ImpostaModalitaFattureProforma(CInt(Request("chiavefattura")), RecordLock, "modifica")

            ' A lock held by the current session, where UserCode equals SessionID, does not block
            ' the user. Only a lock owned by someone else stops the flow here.
            If RecordLock.isLock AndAlso RecordLock.UserCode <> Login.SessionID Then
                GeneraWindowInformazioniRecordLock(RecordLock.UserCode)
                Exit Sub
            End If

            Dim Window As New WebWindow.QuestionWindow(Login, "windowconfermaannullafattura")
            Window.Width = 300
            Window.Height = 100
            ' A missing Language key falls back to the key text, as in the other windows.
            If Language.ContainsKey("annullafattura") Then Window.Title = Language("annullafattura") Else Window.Title = "annullafattura"
            If Language.ContainsKey("domandaannullafattura") Then
                Window.Message &= Language("domandaannullafattura")
            Else
                Window.Message &= "domandaannullafattura"
            End If

            Dim ParameterList As String = "app=" & Request("app")
            ParameterList &= "&page=" & Request("page")
            ParameterList &= "&azione=" & Request("azione")
            ' The URL is built from app, page and azione only, so the same action is re-requested
            ' when the user answers.
            GeneraUrl(ParameterList, True, False, True)
            Dim ParametriScript As String = ParameterList
            Dim ContenitoreScript As String = System.Web.HttpUtility.JavaScriptStringEncode(Request("container2") & "")
            Window.ActionOnYes = "AjaxExecute('" & ParametriScript & "&confermato=true','" & ContenitoreScript & "','POST');"
            Window.ActionOnNo = "AjaxExecute('" & ParametriScript & "&confermato=false','" & ContenitoreScript & "','POST');"
            ' The window is added to this control's Controls, which is how it reaches the page.
            Me.Controls.Add(Window)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
