' Builds the "apply promotion" window for a sales invoice, or for the rows still in transit, and
' then applies the promotions the user ticked. GeneraWindowApplicaPromozione_Tabella_Dati loads
' the candidate promotions and runs the row builder twice. The first pass covers applicable
' entries and adds a checkbox per detail. The second pass covers non-applicable entries and is
' read-only. The builder also extends the Url and the check and uncheck script strings passed by
' reference, so those must be read only after the table is built. ApplicaPromozione later reads
' the chiavirighe and applicarigaN parameters that this Url carries, and applies each chosen
' detail inside one transaction.
Imports System.Data.Odbc
Imports PWKernel
Imports TelnoVan

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Campaign helper used to fetch the applicable promotions for an invoice or for transit rows,
    ''' and to load a single campaign when the per-build cache lacks it.
    ''' </summary>
    Private FunzioniCampagnePromozionali As PWKernel.FunzioniCampagnePromozionali

    ''' <summary>
    ''' Decimal count used in the "N" format of every discount and commission value in the price
    ''' cell. For example, 2 renders a discount of 5 as 5.00, with the separator set by the current
    ''' culture.
    ''' </summary>
    Private NumeroDecimaliSconti As Integer

    ''' <summary>
    ''' Builds the outer promotion grid and returns it, or returns Nothing after logging on any
    ''' error, so callers must handle Nothing. Url, OnClickCheckPromo and OnClickUncheckPromo are
    ''' extended in place for the caller to use afterwards.
    ''' </summary>
    Private Function GeneraWindowApplicaPromozione_Tabella_Dati(ByRef DBData As OdbcConnection, ByRef Url As String, ByRef OnClickCheckPromo As String, ByRef OnClickUncheckPromo As String, ObjCliente As PWKernel.FunzioniElementi.AnagraficaElementi, Causale As String) As Web.UI.WebControls.Table
        Try
            Dim ChiaviRighe As String = ""
            'Aggiornamento 27/04/2017
            'Utilizzo un hash per contenere dente prodotto i dettagli promozioni raggruppandoli per promo (per ogni prodotto si potrebbero causare più quantita che farebbero scattare più promozioni, ma con condizioni e promozioni identiche)
            Dim HashDettagli As New Hashtable
            Dim Row As New Web.UI.WebControls.TableRow
            Dim Cell As New Web.UI.WebControls.TableCell


            ' Outer grid; each data row has three cells: product 20%, quantity 10% and an inner
            ' detail table 70%.
            Dim Tabella As New Web.UI.WebControls.Table()
            Tabella.CssClass = "CoolGridSmall"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellSpacing = 0
            Tabella.CellPadding = 0
            'Recupero le promozioni applicabili alle righe tramite la tabella temporanea del carrello e le condizioni che andranno a verificare le quantita acquistate
            Dim DatiPromozioniApplicabili As New Hashtable
            ' Filled by the retrieval call together with DatiPromozioniApplicabili. The second
            ' pass iterates it as the non-applicable entries, where each value is a single
            ' campaign detail rather than a list.
            Dim HashCampagne As New Hashtable
            'Verifico l'azione per decidere se fare l'applicazione su fatture definitive o in transito
            Select Case Request("azione")
                ' The request's azione picks the source. For any other value, both tables stay
                ' empty and only the "nothing available" row is produced.
                Case "applicapromozione"
                    'Recupero le promo da applicare sulla fattura
                    If Not FunzioniCampagnePromozionali.RecuperaPromozioniDaApplicareSuFattura(DBData, Request("chiavefattura"), DatiPromozioniApplicabili, HashCampagne) Then Throw New Exception("er_RecuperaPromozioniDaApplicareSuFattura_" & Request("chiavefattura"))
                ' Transit rows have no invoice key yet, so they are looked up by client code and
                ' causale instead.
                Case "applicapromozioneintransito"
                    'Recupero le promo da applicare sul transito della fattura
                    If Not FunzioniCampagnePromozionali.RecuperaPromozioniDaApplicareSuTransitoFatture(DBData, ObjCliente.Codice, Causale, DatiPromozioniApplicabili, HashCampagne) Then Throw New Exception("er_RecuperaPromozioniDaApplicareSuTransitoFatture_" & ObjCliente.Codice)
            End Select
            ' Collects the key of each row the first pass renders, each followed by a comma.
            Dim ChiaviRighePromoApplicabili As String = ""
            ' By argument position, DatiPromozioniApplicabili becomes the entries the loop
            ' iterates, and the local HashDettagli becomes the loop's campaign cache. Campaigns
            ' loaded here are therefore reused by the second pass. Passing True adds the
            ' checkboxes, scripts and one applicarigaN fragment per row to Url.
            GeneraWindowApplicaPromozione_Tabella_Dati_Ciclo(DBData, Url, OnClickCheckPromo, OnClickUncheckPromo, ObjCliente, Causale, ChiaviRighePromoApplicabili, Tabella, DatiPromozioniApplicabili, HashDettagli, True)
            ' Removes the trailing comma left by the loop, e.g. "12,15," becomes "12,15". An empty
            ' string stays empty, so ApplicaPromozione then does no database work.
            If ChiaviRighePromoApplicabili.Length > 0 Then
                If ChiaviRighePromoApplicabili.EndsWith(",") Then
                    ChiaviRighePromoApplicabili = ChiaviRighePromoApplicabili.TrimEnd(",")
                End If
            End If
            ' The applicarigaN fragments were appended during the loop, so they come before
            ' chiavirighe in Url. ApplicaPromozione splits chiavirighe to know which applicarigaN
            ' values to read.
            Url &= "&chiavirighe=" & ChiaviRighePromoApplicabili
            ' The non-applicable section appears only when the retrieval returned such entries.
            If HashCampagne IsNot Nothing AndAlso HashCampagne.Count > 0 Then
                'Aggiungo una riga di separazione tra promoapplicabili e promo non applicabili
                If Tabella.Rows.Count > 0 Then
                    ' Blank separator row spanning six columns, added only when applicable rows
                    ' already exist, so the section never starts with an empty line.
                    Row = New Web.UI.WebControls.TableRow()
                    Cell = New Web.UI.WebControls.TableCell()
                    Cell.Width = Web.UI.WebControls.Unit.Percentage(100)
                    Cell.ColumnSpan = 6
                    Cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center

                    Row.Cells.Add(Cell)
                    Tabella.Rows.Add(Row)
                End If
                'Aggiungo intestazione promozioni non applicabili
                Row = New Web.UI.WebControls.TableRow()
                Cell = New Web.UI.WebControls.TableCell()
                ' Full-width red heading introducing the read-only section.
                Cell.CssClass = "RedCell"
                Cell.Width = Web.UI.WebControls.Unit.Percentage(100)
                Cell.ColumnSpan = 6
                Cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                ' Translated labels fall back to the key itself when the Language dictionary lacks
                ' it; the same pattern is used for every label in this file.
                If Language.ContainsKey("at_promozioniapplicabili") Then
                    Cell.Text = Language("at_promozioniapplicabili")
                Else
                    Cell.Text = "at_promozioniapplicabili"
                End If
                Row.Cells.Add(Cell)
                ' The next call passes the two tables in swapped roles: HashCampagne is iterated
                ' and HashDettagli is still the cache. It passes False, so no checkboxes, scripts
                ' or Url fragments are made. Keys it adds to ChiaviRighePromoApplicabili come
                ' after that string was copied into Url, so they never reach ApplicaPromozione.
                Tabella.Rows.Add(Row)
                'genero le righe delle promo non applicabili
                GeneraWindowApplicaPromozione_Tabella_Dati_Ciclo(DBData, Url, OnClickCheckPromo, OnClickUncheckPromo, ObjCliente, Causale, ChiaviRighePromoApplicabili, Tabella, HashCampagne, HashDettagli, False)
            End If
            ' With no rows from either pass, a single centred "no promotion available" row is
            ' shown instead of an empty grid.
            If Tabella.Rows.Count = 0 Then
                Row = New Web.UI.WebControls.TableRow()
                Cell = New Web.UI.WebControls.TableCell()
                Cell.Width = Web.UI.WebControls.Unit.Percentage(100)
                Cell.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                If Language.ContainsKey("nessunapromozionedisponibile") Then
                    Cell.Text = Language("nessunapromozionedisponibile")
                Else
                    Cell.Text = "nessunapromozionedisponibile"
                End If
                Row.Cells.Add(Cell)
                Tabella.Rows.Add(Row)
            End If

            Return Tabella
        Catch ex As Exception
            ' Retrieval failures thrown above also end here, so the caller gets Nothing rather
            ' than a partial table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one outer row per entry of HashDettagli. DettagliApplicabili decides both the shape of
    ''' each entry's value and whether interactive parts are emitted. Any exception is logged and
    ''' stops the loop: rows already added to Table, and text already appended to the ByRef strings,
    ''' remain.
    ''' </summary>
    Private Sub GeneraWindowApplicaPromozione_Tabella_Dati_Ciclo(ByRef DBData As OdbcConnection, ByRef Url As String, ByRef OnClickCheckPromo As String, ByRef OnClickUncheckPromo As String, ObjCliente As PWKernel.FunzioniElementi.AnagraficaElementi, Causale As String, ByRef ChiaviRighe As String, ByRef Table As Web.UI.WebControls.Table, ByRef HashDettagli As Hashtable, ByRef HashCampagne As Hashtable, DettagliApplicabili As Boolean)
        Try
            'Aggiornamento 27/04/2017
            'Utilizzo un hash per contenere dente prodotto i dettagli promozioni raggruppandoli per promo (per ogni prodotto si potrebbero causare più quantita che farebbero scattare più promozioni, ma con condizioni e promozioni identiche)

            'Ciclo le righe della fattura        
            For Each RigaPromo As DictionaryEntry In HashDettagli
                'In una hashtable conterrò le campagne e lr liste delle sulle quali è stata effettuata un'applicazione di prezzo promo
                Dim ListaDettaglioCampagnaApplicabili As New ArrayList

                ' Applicable entries hold a list of campaign details in Value. Non-applicable
                ' entries hold one detail, which is wrapped in a new list so the same inner loop
                ' serves both.
                If DettagliApplicabili Then
                    ListaDettaglioCampagnaApplicabili = RigaPromo.Value
                Else
                    'Inserisco i dettagli della sezione dati vendita e consegna
                    ListaDettaglioCampagnaApplicabili.Add(RigaPromo.Value)
                End If

                'Verifico Campagna             
                Dim Campagna As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale

                'Recupero prodotto della riga
                Dim Prodotto As String = ""
                Dim Descrizione As String = ""
                Dim QuantitaAcquistata As Decimal = 0
                Dim ChiaveRiga As Integer = 0
                ' The entry key's type depends on azione: an invoice row or a transit row. If the
                ' key is not of that type the cast throws; for an unknown azione the product stays
                ' blank and the row key stays 0.
                Select Case Request("azione")
                    Case "applicapromozione"
                        Dim Riga As PWKernel.FunzioniFattureVendita.RigaFattura = RigaPromo.Key
                        'Recupero codici per generazione
                        Prodotto = Riga.Prodotto
                        Descrizione = Riga.DescrizioneProdotto
                        QuantitaAcquistata = Riga.Quantita
                        ChiaveRiga = Riga.Chiave
                    Case "applicapromozioneintransito"
                        Dim Riga As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = RigaPromo.Key
                        'Recupero codici per generazione
                        Prodotto = Riga.Prodotto
                        Descrizione = Riga.DescrizioneProdotto
                        QuantitaAcquistata = Riga.Quantita
                        ChiaveRiga = Riga.Chiave
                End Select

                Dim Row As New Web.UI.WebControls.TableRow()
                Dim Cell As New Web.UI.WebControls.TableCell()
                Cell.Width = Web.UI.WebControls.Unit.Percentage(20)
                Cell.CssClass = "textTruncate"
                Cell.Text = Prodotto & " - " & Descrizione
                Cell.ToolTip = Prodotto & " - " & Descrizione
                Row.Cells.Add(Cell)

                Dim CellQta As New Web.UI.WebControls.TableCell()
                CellQta.Width = Web.UI.WebControls.Unit.Percentage(10)
                CellQta.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Right
                ' Applicable rows show the purchased quantity here. Non-applicable rows leave the
                ' cell empty for now and fill it with the detail's threshold inside the loop
                ' below.
                If DettagliApplicabili Then
                    CellQta.Text = QuantitaAcquistata.ToString("N" & NumeroDecimaliQuantita)
                End If
                Row.Cells.Add(CellQta)


                Cell = New Web.UI.WebControls.TableCell()
                Cell.Width = Web.UI.WebControls.Unit.Percentage(70)
                Dim Tabella As New Web.UI.WebControls.Table()
                ' The inner table's ID is rebuilt on the client as ClientID & "_TableRiga_" & key,
                ' both by the checkbox onclick and by the Url fragment, so these three must stay
                ' in step.
                Tabella.ID = "TableRiga_" & ChiaveRiga
                Tabella.CssClass = "TabellaInterna"
                Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
                Tabella.CellSpacing = 0
                Tabella.CellPadding = 0


                ' Only the first detail of each row is given a line in the "check" script, so that
                ' script pre-selects one promotion per row.
                Dim IsFirstApplicabile As Boolean = True
                'Ciclo le promozioni per aggiungere le righe
                For Each DettaglioPromo As PWKernel.FunzioniCampagnePromozionali.DettaglioCampagna In ListaDettaglioCampagnaApplicabili
                    ' The cache is the same Hashtable across both passes, so each campaign is
                    ' loaded from the database at most once per table build and reused by later
                    ' details.
                    If HashCampagne.ContainsKey(DettaglioPromo.ChiaveCampagna) Then
                        Campagna = HashCampagne(DettaglioPromo.ChiaveCampagna)
                    Else
                        'Prelevo la promo della riga
                        Campagna = FunzioniCampagnePromozionali.RecuperaCampagnaPromozionale(DBData, DettaglioPromo.ChiaveCampagna, False)
                        'Inserisco in hash
                        HashCampagne.Add(DettaglioPromo.ChiaveCampagna, Campagna)
                    End If

                    ' The quantity column shows the detail's threshold. If a list held several
                    ' details the last one would win, but this pass always has exactly one.
                    If Not DettagliApplicabili Then
                        'Inseriscoi coolumq quantita scaglione
                        CellQta.Text = DettaglioPromo.QuantitaScaglione.ToString("N" & NumeroDecimaliQuantita)
                    End If

                    ' Inner detail row: description 30%, info button 5%, prices 15%, free gifts
                    ' 15%, checkbox 5%.
                    Dim RowDettaglio As New Web.UI.WebControls.TableRow()
                    'promo
                    Dim CellDettaglio As New Web.UI.WebControls.TableCell()
                    CellDettaglio.Width = Web.UI.WebControls.Unit.Percentage(30)
                    CellDettaglio.CssClass = "textTruncate"
                    CellDettaglio.Text = Campagna.Descrizione
                    RowDettaglio.Cells.Add(CellDettaglio)
                    'Icona di info grande
                    CellDettaglio = New Web.UI.WebControls.TableCell()
                    CellDettaglio.Width = Web.UI.WebControls.Unit.Percentage(5)
                    CellDettaglio.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                    Dim ButtonInfo As New System.Web.UI.HtmlControls.HtmlInputButton
                    ' The button opens the campaign card in view mode through
                    ' Utility.CreaScriptCambioTab, passing the campaign key in the query string.
                    ButtonInfo.ID = "ButtonInfoPromo_" & Campagna.Chiave
                    ButtonInfo.Attributes.Add("class", "ButtonInfo")
                    ButtonInfo.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?app=GestioneCampagnePromozionali&page=3&chiavecampagna=" & Campagna.Chiave & "&modalitascheda=visualizza", ""))
                    CellDettaglio.Controls.Add(ButtonInfo)
                    RowDettaglio.Cells.Add(CellDettaglio)
                    'Promo
                    CellDettaglio = New Web.UI.WebControls.TableCell()
                    CellDettaglio.Width = Web.UI.WebControls.Unit.Percentage(15)
                    CellDettaglio.CssClass = "textTruncate"
                    ' The text is built from up to three sections (new price, discounts,
                    ' commissions), each ending with <BR>. The final break is trimmed after all
                    ' sections are added.
                    Dim TextPrezzi As String = ""
                    ' A zero unit price means the promotion sets no price, so the section is
                    ' omitted; otherwise it is formatted with NumeroDecimaliValori.
                    If DettaglioPromo.PrezzoUnitario <> 0 Then
                        If Language.ContainsKey("nuovoprezzoprodotto") Then
                            TextPrezzi = Language("nuovoprezzoprodotto")
                        Else
                            TextPrezzi = "nuovoprezzoprodotto"
                        End If
                        TextPrezzi &= ": " & DettaglioPromo.PrezzoUnitario.ToString("N" & NumeroDecimaliValori)
                        TextPrezzi &= "<BR>"
                    End If
                    ' True when any of Sconto1 through Sconto9 is non-zero, so the discount
                    ' section appears only if at least one discount exists.
                    If Not (DettaglioPromo.Sconto1 = 0 AndAlso DettaglioPromo.Sconto2 = 0 AndAlso
                            DettaglioPromo.Sconto3 = 0 AndAlso DettaglioPromo.Sconto4 = 0 AndAlso
                            DettaglioPromo.Sconto5 = 0 AndAlso DettaglioPromo.Sconto6 = 0 AndAlso
                            DettaglioPromo.Sconto7 = 0 AndAlso DettaglioPromo.Sconto8 = 0) OrElse
                            DettaglioPromo.Sconto9 <> 0 Then
                        ' The prefix states whether the discounts replace or add to the row's
                        ' discounts. Any other AzioneSconti value gives no prefix.
                        If DettaglioPromo.AzioneSconti = FunzioniCampagnePromozionali.AzionePerPrezzoDettaglioCampagna.SostituisciSconti Then
                            If Language.ContainsKey("sostituiscisconti") Then
                                TextPrezzi &= Language("sostituiscisconti")
                            Else
                                TextPrezzi &= "sostituiscisconti"
                            End If
                        ElseIf DettaglioPromo.AzioneSconti = FunzioniCampagnePromozionali.AzionePerPrezzoDettaglioCampagna.AggiungiAgliSconti Then
                            If Language.ContainsKey("aggiungisconti") Then
                                TextPrezzi &= Language("aggiungisconti")
                            Else
                                TextPrezzi &= "aggiungisconti"
                            End If
                        End If
                        ' Each non-zero discount adds " label value". For example,
                        ' AggiungiAgliSconti with Sconto1 10, Sconto3 5 and two decimals gives
                        ' "aggiungisconti sc1 10.00 sc3 5.00<BR>".
                        If DettaglioPromo.Sconto1 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc1") Then
                                TextPrezzi &= Language("sc1")
                            Else
                                TextPrezzi &= "sc1"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto1.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.Sconto2 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc2") Then
                                TextPrezzi &= Language("sc2")
                            Else
                                TextPrezzi &= "sc2"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto2.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.Sconto3 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc3") Then
                                TextPrezzi &= Language("sc3")
                            Else
                                TextPrezzi &= "sc3"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto3.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.Sconto4 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc4") Then
                                TextPrezzi &= Language("sc4")
                            Else
                                TextPrezzi &= "sc4"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto4.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.Sconto5 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc5") Then
                                TextPrezzi &= Language("sc5")
                            Else
                                TextPrezzi &= "sc5"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto5.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.Sconto6 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc6") Then
                                TextPrezzi &= Language("sc6")
                            Else
                                TextPrezzi &= "sc6"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto6.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.Sconto7 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc7") Then
                                TextPrezzi &= Language("sc7")
                            Else
                                TextPrezzi &= "sc7"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto7.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.Sconto8 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc8") Then
                                TextPrezzi &= Language("sc8")
                            Else
                                TextPrezzi &= "sc8"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto8.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.Sconto9 <> 0 Then
                            TextPrezzi &= " "
                            If Language.ContainsKey("sc9") Then
                                TextPrezzi &= Language("sc9")
                            Else
                                TextPrezzi &= "sc9"
                            End If
                            TextPrezzi &= " " & DettaglioPromo.Sconto9.ToString("N" & NumeroDecimaliSconti)
                        End If
                        TextPrezzi &= "<BR>"
                    End If
                    ' True when at least one of the three commissions is positive; zero or
                    ' negative commissions are never shown.
                    If Not (DettaglioPromo.ProvvigioneAgente <= 0 AndAlso DettaglioPromo.ProvvigioneCapozona <= 0) OrElse DettaglioPromo.ProvvigioneNegozio > 0 Then
                        'provvigioni 
                        If DettaglioPromo.ProvvigioneAgente > 0 Then
                            ' Commission labels are fixed strings, not translated, and use the
                            ' discount decimal count.
                            TextPrezzi &= " pr.age. " & DettaglioPromo.ProvvigioneAgente.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.ProvvigioneCapozona > 0 Then
                            TextPrezzi &= " pr.cap. " & DettaglioPromo.ProvvigioneCapozona.ToString("N" & NumeroDecimaliSconti)
                        End If
                        If DettaglioPromo.ProvvigioneNegozio > 0 Then
                            TextPrezzi &= " pr.neg. " & DettaglioPromo.ProvvigioneNegozio.ToString("N" & NumeroDecimaliSconti)
                        End If
                        TextPrezzi &= "<BR>"
                    End If
                    ' Removes the last four characters, the final <BR>. For example, a detail with
                    ' only a price of 12.5 and two decimals ends as "nuovoprezzoprodotto: 12.50".
                    ' The tooltip receives the same text, including any inner <BR>.
                    If TextPrezzi.EndsWith("<BR>") Then
                        TextPrezzi = TextPrezzi.Remove(TextPrezzi.Length - 4, 4)
                    End If
                    CellDettaglio.Text = TextPrezzi
                    CellDettaglio.ToolTip = TextPrezzi
                    RowDettaglio.Cells.Add(CellDettaglio)
                    'prodotti in omaggio
                    CellDettaglio = New Web.UI.WebControls.TableCell()
                    CellDettaglio.Width = Web.UI.WebControls.Unit.Percentage(15)
                    CellDettaglio.CssClass = "textTruncate"
                    ' Free-gift lines; gifts with a blank product code are skipped.
                    For Each GadgetOmaggio As PWKernel.FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna In DettaglioPromo.ListaGadgetInOmaggio
                        If GadgetOmaggio.CodiceProdotto.Trim <> "" Then
                            'Prendo le informazioni prodotto in omaggio
                            Dim ProdottoOmaggio As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, GadgetOmaggio.CodiceProdotto, False, False)
                            ' An unknown gift product throws, which ends the whole pass through
                            ' the method's Catch; rows added before it stay in the table.
                            If ProdottoOmaggio.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & GadgetOmaggio.CodiceProdotto)

                            ' For example, a gift of quantity 2 of product P01 reads "2.00 x P01 -
                            ' description" with two quantity decimals.
                            Dim Testo As String = GadgetOmaggio.Quantita.ToString("N" & NumeroDecimaliQuantita) & " x " & ProdottoOmaggio.Codice & " - " & ProdottoOmaggio.Descrizione
                            CellDettaglio.Text &= Testo
                            CellDettaglio.ToolTip &= Testo
                            ' Text has just had Testo appended, so this check always passes. Every
                            ' gift line, including the last, is therefore followed by a break, and
                            ' the tooltip by a new line.
                            If CellDettaglio.Text <> "" Then
                                CellDettaglio.Text &= "<br/>"
                            End If
                            If CellDettaglio.ToolTip <> "" Then
                                CellDettaglio.ToolTip &= Environment.NewLine
                            End If

                        End If
                    Next
                    RowDettaglio.Cells.Add(CellDettaglio)
                    'radio
                    CellDettaglio = New Web.UI.WebControls.TableCell()
                    CellDettaglio.Width = Web.UI.WebControls.Unit.Percentage(5)
                    ' Only applicable details get a checkbox; the read-only section leaves the
                    ' cell empty.
                    If DettagliApplicabili Then
                        Dim Radio As New System.Web.UI.HtmlControls.HtmlInputCheckBox()
                        ' The ID encodes both row and detail keys and matches the IDs used in the
                        ' check and uncheck scripts. The value carries the detail key that
                        ' CheckedDataToString collects.
                        Radio.ID = "RadioKR_" & ChiaveRiga & "_KD_" & DettaglioPromo.Chiave
                        Radio.Value = DettaglioPromo.Chiave
                        Radio.Checked = False
                        ' Passes the rendered ID of this row's inner table to the client-side
                        ' CheckboxAsRadio, built as the control's ClientID, an underscore and the
                        ' table ID.
                        Radio.Attributes.Add("onclick", "CheckboxAsRadio(this,'" & Me.ClientID & "_" & Tabella.ID & "')")
                        CellDettaglio.Controls.Add(Radio)
                    End If

                    CellDettaglio.HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Center
                    RowDettaglio.Cells.Add(CellDettaglio)
                    'in ogni caso non prendo i dettagli della sezione dati consegna e vendita per fatturare solo i dettagli effettivamente applicati
                    Tabella.Rows.Add(RowDettaglio)
                    'Costruisco script per check riga
                    If DettagliApplicabili Then
                        ' The check script sets only the row's first detail, while the uncheck
                        ' script below clears every detail of every applicable row.
                        If IsFirstApplicabile Then
                            OnClickCheckPromo &= "$('" & Me.ClientID & "_RadioKR_" & ChiaveRiga & "_KD_" & DettaglioPromo.Chiave & "').checked = true;"
                            IsFirstApplicabile = False
                        End If
                        'Costruisco script per uncheck riga
                        OnClickUncheckPromo &= "$('" & Me.ClientID & "_RadioKR_" & ChiaveRiga & "_KD_" & DettaglioPromo.Chiave & "').checked = false;"
                    End If
                Next
                ' The fragment closes a single-quoted script string, so CheckedDataToString is
                ' evaluated when the click runs. For row 42 and ClientID "uc" it adds
                ' "&applicariga42='+ CheckedDataToString('uc_TableRiga_42','value')+'".
                ' ApplicaPromozione converts the value with CInt, so it must be one detail key or
                ' empty.
                If DettagliApplicabili Then
                    'Costruisco url
                    Url &= "&applicariga" & ChiaveRiga & "='+ CheckedDataToString('" & Me.ClientID & "_TableRiga_" & ChiaveRiga & "','value')+'"
                End If
                ' The inner table is attached even when it has no detail rows.
                Cell.Controls.Add(Tabella)
                Row.Cells.Add(Cell)
                'Aggiungo riga
                Table.Rows.Add(Row)
                ' Every processed row adds its key and a comma, whatever its detail count; the
                ' caller trims the final comma.
                ChiaviRighe &= ChiaveRiga & ","
            Next
        Catch ex As Exception
            ' Errors are only logged, so the caller carries on with whatever was built.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the window header: a promotion icon, a title naming the client, and the caller's
    ''' button. The table is added to Window; errors are logged and leave the window without a
    ''' header.
    ''' </summary>
    Private Sub GeneraWindowApplicaPromozione_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow, ObjCliente As PWKernel.FunzioniElementi.AnagraficaElementi, ByRef Button As System.Web.UI.HtmlControls.HtmlInputButton)
        Try
            Dim Tabella As New Web.UI.WebControls.Table()
            Tabella.CssClass = "WhiteTable"
            Tabella.Width = Web.UI.WebControls.Unit.Percentage(100)
            Tabella.CellPadding = 3
            Tabella.CellSpacing = 0
            'Azienda
            Dim RowAzienda As New Web.UI.WebControls.TableRow()
            Dim CellAzienda As New Web.UI.WebControls.TableCell()
            'Icona
            CellAzienda.Width = Web.UI.WebControls.Unit.Pixel(60)
            ' Left cell, 60 pixels wide, holds a DIV whose CSS classes draw the promotion icon.
            Dim DivIcona As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            DivIcona.Attributes.Add("Class", "IconDiv Promo")
            CellAzienda.Controls.Add(DivIcona)
            RowAzienda.Cells.Add(CellAzienda)
            CellAzienda = New Web.UI.WebControls.TableCell()
            ' Title text is the translated heading followed by the client code and business name.
            CellAzienda.CssClass = "BlueCell"
            If Language.ContainsKey("intestazioneapplicapromozione") Then
                CellAzienda.Text = Language("intestazioneapplicapromozione")
            Else
                CellAzienda.Text = "intestazioneapplicapromozione"
            End If
            CellAzienda.Text &= " " & ObjCliente.Codice & " - " & ObjCliente.RagioneSociale
            RowAzienda.Cells.Add(CellAzienda)
            CellAzienda = New Web.UI.WebControls.TableCell()
            CellAzienda.Width = Web.UI.WebControls.Unit.Pixel(100)
            ' The button is created by the caller and only placed here, in a 100-pixel right cell.
            CellAzienda.Controls.Add(Button)
            RowAzienda.Cells.Add(CellAzienda)
            Tabella.Rows.Add(RowAzienda)
            Tabella.Rows.Add(RowAzienda)
            Window.Controls.Add(Tabella)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message key when the submitted quantity is below the promotion minimum, an empty
    ''' string when it passes, or an error key if parsing fails.
    ''' </summary>
    Private Function ControllaDatiApplicaPromozione() As String
        Try
            Dim QuantitaTotaleSuRiga As Decimal = 0
            ' A blank value counts as 0. A comma is turned into a dot before parsing with
            ' FormatoDecimali, e.g. "3,5" becomes 3.5.
            If (Request("quantita") & "").Trim <> "" Then QuantitaTotaleSuRiga = CDec(Double.Parse(Request("quantita").Replace(",", "."), FormatoDecimali))

            Dim QuantitaMinimaPromozione As Decimal = 0
            If (Request("qtamin") & "").Trim <> "" Then QuantitaMinimaPromozione = CDec(Double.Parse(Request("qtamin").Replace(",", "."), FormatoDecimali))

            ' For example, quantita 3.5 and qtamin 5 return at_qtaminpromo; equal values pass.
            If QuantitaTotaleSuRiga < QuantitaMinimaPromozione Then
                Return "at_qtaminpromo"
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any parse failure lands here, so malformed input yields this error key rather than
            ' an exception.
            Return "er_ControllaDatiApplicaPromozione"
        End Try
    End Function

    ''' <summary>
    ''' Applies the selected promotion detail to each row listed in chiavirighe within a single
    ''' transaction. It then returns to the invoice card with an ok or error message. Connections
    ''' are closed in Finally whatever happens.
    ''' </summary>
    Private Sub ApplicaPromozione()
        Dim DBData As New OdbcConnection
        Dim ADOTrans As OdbcTransaction = Nothing
        Dim DBRecalcPrices As New OdbcConnection
        Try
            'Modifica 01/04/2019
            'Verifico se devo popolare la chiave dettaglio riga della distinta base Elos per i dettagli aggiunti al placeholder per le promo
            Dim DistintaBaseElos As Boolean = False

            ' Boolean.Parse throws on a value other than True or False, which ends in the error
            ' redirect before any connection is opened.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                DistintaBaseElos = True
            End If

            'Recupero info riga
            Dim ChiaviRighe As String = (Request("chiavirighe") & "").Trim
            ' An empty list means nothing was applicable; no connection is opened, yet the ok
            ' message is still shown.
            If ChiaviRighe <> "" Then
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()
                ' All row updates run in this transaction on DBData. DBRecalcPrices is a second
                ' open connection passed alongside it and is not part of the transaction.
                ADOTrans = DBData.BeginTransaction()
                DBRecalcPrices.ConnectionString = Login.DBAziendaString
                DBRecalcPrices.Open()
                ' Each key comes from the list built by the table, so it must convert with CInt;
                ' an empty segment would throw and roll everything back.
                For Each ChiaveRiga As String In ChiaviRighe.Split(",")
                    Dim Riga As Integer = CInt(ChiaveRiga)
                    'Recupero info 
                    Dim ChiaviDettaglioPromoDaApplicare As String = (Request("applicariga" & Riga) & "").Trim
                    ' A row with no ticked detail sends an empty value and is simply skipped.
                    If ChiaviDettaglioPromoDaApplicare <> "" Then
                        Dim Dettaglio As Integer = CInt(ChiaviDettaglioPromoDaApplicare)
                        ' The first failing row throws, and the rollback in Catch undoes every row
                        ' already applied in this request.
                        If Not FunzioniFattureVendita.ApplicaPromozioneSuRiga(DBData, ADOTrans, DBRecalcPrices, Riga, Dettaglio, DistintaBaseElos) Then Throw New Exception("er_ApplicaPromozioneSuRiga_KR_" & Riga & "_KD_" & Dettaglio)
                    End If
                Next
                ' Commit happens only after every listed row succeeded.
                ADOTrans.Commit()
                DBData.Close()
                DBRecalcPrices.Close()
            End If
            VaiSchedaFattura("ok_applicapromozione")
        Catch ex As Exception
            ' ADOTrans is still Nothing when the failure happened before the transaction began, so
            ' there is nothing to roll back.
            If ADOTrans IsNot Nothing Then ADOTrans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_applicapromozione")
        Finally
            ' A State other than 0 (ConnectionState.Closed) means the connection is still open
            ' after an error path.
            If DBData.State <> 0 Then DBData.Close()
            If DBRecalcPrices.State <> 0 Then DBRecalcPrices.Close()
        End Try
    End Sub

End Class
