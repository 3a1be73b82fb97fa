' Confirms two kinds of warehouse movement lists inside an ODBC transaction supplied by the
' caller. One kind moves commercial-return quantities out of their stock, repair or scrap buckets;
' the other loads picked goods onto job-order detail rows. Both functions walk the confirmed list
' rows, fetch each row's grouped picks and cache the records they touch in dictionaries keyed by
' record id, so repeated keys build up in one in-memory copy. The return path writes the cached
' return rows back only after all picks are applied, then decides each originating return's new
' state; the job-order path writes a stock movement and a quantity update for each pick share as
' it goes. Any failure is thrown as a coded message, logged with the current user and turned into
' a False result, and commit or rollback is left to the caller.
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Returns True only when every pick of every row has been applied and every originating return
    ''' has been re-evaluated. Picks and supplier delivery rows are read through DBdataRead, while
    ''' return rows, residuals and state changes go through DBdata within DBdataTran.
    ''' </summary>
    Public Function ConfermaListaMovimentazione_ResoComm(ByRef DBdataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ObjLista As ListaMovimentazione, ByVal ListaRighe As ArrayList) As Boolean
        ConfermaListaMovimentazione_ResoComm = False
        Try
            Dim FNResiComm As New FunzioniResiComm(Login)
            Dim FNDDTFor As New FunzioniDDTFornitore(Login)
            Dim FNControlloQualita As New FunzioniControlloQualita(Login)
            ' The three causal codes and the AUTOROTTAMATI flag come from the GestioneMagazzino
            ' parameter set; this dictionary is read again when the originating returns are
            ' checked.
            Dim ParamMagazzino As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
            ' Cache of return rows keyed by the string key from the row's origin list. Every
            ' change is made on the cached copy and written to the database only after all picks
            ' are processed, so a return row shared by several picks or list rows collects all its
            ' moved quantities before a single update.
            Dim CauseRigheResoDaAggiornare As Hashtable = (New Hashtable)
            Dim CausaleNomeFile As Hashtable = (New Hashtable)
            Dim RigaReso As FunzioniResiComm.RigaReso = Nothing
            Dim TestataReso As FunzioniResiComm.TestataReso = Nothing
            ' Each causale stays empty unless the matching parameter is present and non-blank; the
            ' list's CodiceConfigurazione is matched against these three to choose which bucket of
            ' the return row the confirmed quantity is moved from.
            Dim CausaleResoCommOK As String = ""
            Dim CausaleResoCommDS As String = ""
            Dim CausaleResoCommDR As String = ""

            'imposto le causali 
            If ParamMagazzino.ContainsKey("CONFLISTSCARICORESOCOMMOK") AndAlso (ParamMagazzino("CONFLISTSCARICORESOCOMMOK") & "").Trim <> "" Then CausaleResoCommOK = ParamMagazzino("CONFLISTSCARICORESOCOMMOK")
            If ParamMagazzino.ContainsKey("CONFLISTSCARICORESOCOMMDS") AndAlso (ParamMagazzino("CONFLISTSCARICORESOCOMMDS") & "").Trim <> "" Then CausaleResoCommDS = ParamMagazzino("CONFLISTSCARICORESOCOMMDS")
            If ParamMagazzino.ContainsKey("CONFLISTSCARICORESOCOMMDR") AndAlso (ParamMagazzino("CONFLISTSCARICORESOCOMMDR") & "").Trim <> "" Then CausaleResoCommDR = ParamMagazzino("CONFLISTSCARICORESOCOMMDR")

            For Each RigaLista As RigaListaMovimentazione In ListaRighe
                Dim PrelieviListaMovimentazione As ArrayList = RecuperaPrelieviListaMovimentazioneRaggruppate(DBdataRead, RigaLista.Chiave, "CHIAVE")
                ' Nothing signals a read failure; this coded exception, like every Throw here,
                ' ends the whole confirmation with False from the catch block.
                If PrelieviListaMovimentazione Is Nothing Then Throw New Exception("er_RecuperaPrelieviListaMovimentazioneRaggruppate_" & RigaLista.Chiave)
                For Each PrelievoLista As PrelievoListaMovimentazione In PrelieviListaMovimentazione
                    ' The origin keys are split once per pick, so each pick is offered to every
                    ' return row linked to the list row in listed order, and each later row
                    ' receives only what the earlier ones left of the pick's quantity.
                    Dim ChiaviRigheReso As String() = RigaLista.ListaChiaviRigheOrigine.Split(",")
                    For Each ChiaveRigaReso As String In ChiaviRigheReso
                        If CauseRigheResoDaAggiornare.ContainsKey(ChiaveRigaReso) Then
                            RigaReso = CauseRigheResoDaAggiornare(ChiaveRigaReso)
                        Else
                            RigaReso = FNResiComm.RecuperaRigaReso(DBdata, DBdataTran, ChiaveRigaReso)
                            ' A ChiaveRiga of zero or less means the return row was not found.
                            If RigaReso.ChiaveRiga <= 0 Then Throw New Exception("er_RecuperaRigaReso_" & ChiaveRigaReso)
                            CauseRigheResoDaAggiornare.Add(ChiaveRigaReso, RigaReso)
                        End If
                        ' Supplier delivery rows are narrowed to those tied to this return row and
                        ' to the pick's lot (ChiaveTestataLotto), so quantity is applied per
                        ' delivery row of that lot.
                        Dim ColRigheDDTFor As ArrayList = FNDDTFor.RecuperaRigheDDTFornitoreDaChiaveRigaReso(DBdataRead, RigaReso.ChiaveRiga, PrelievoLista.ChiaveTestataLotto, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                        If ColRigheDDTFor Is Nothing Then Throw New Exception("er_RecuperaRigheDDTFornitoreDaChiaveRigaReso_" & RigaReso.ChiaveRiga & "_" & PrelievoLista.ChiaveTestataLotto)
                        For Each RigaDDTFor As FunzioniDDTFornitore.RigaDDT In ColRigheDDTFor
                            ' The moved quantity is the smallest of the pick's remaining quantity,
                            ' the delivery row quantity and what is still unmoved in the selected
                            ' bucket. For example, pick 10, delivery row 6, AMagazzino 8 with 5
                            ' already moved gives min(10,6)=6, capped to 8-5=3, so 3 is moved, the
                            ' moved total becomes 8 and the pick keeps 7.
                            Dim Quantita As Decimal = PrelievoLista.Quantita
                            If RigaDDTFor.Quantita < Quantita Then
                                Quantita = RigaDDTFor.Quantita
                            End If
                            'aggiorno la riga reso
                            Select Case ObjLista.CodiceConfigurazione
                                Case CausaleResoCommOK
                                    ' Capping keeps each Spostata counter from passing its bucket;
                                    ' when the bucket is already fully moved the quantity becomes
                                    ' 0 and the residual and pick are lowered by 0.
                                    If (RigaReso.QuantitaAMagazzino - RigaReso.QuantitaaMagazzinoSpostata) < Quantita Then
                                        Quantita = (RigaReso.QuantitaAMagazzino - RigaReso.QuantitaaMagazzinoSpostata)
                                    End If
                                    RigaReso.QuantitaaMagazzinoSpostata += Quantita
                                Case CausaleResoCommDS
                                    If (RigaReso.QuantitaDaSistemare - RigaReso.QuantitaDaSistemareSpostata) < Quantita Then
                                        Quantita = (RigaReso.QuantitaDaSistemare - RigaReso.QuantitaDaSistemareSpostata)
                                    End If
                                    RigaReso.QuantitaDaSistemareSpostata += Quantita
                                Case CausaleResoCommDR
                                    If (RigaReso.QuantitaRottamati - RigaReso.QuantitaRottamatiSpostata) < Quantita Then
                                        Quantita = (RigaReso.QuantitaRottamati - RigaReso.QuantitaRottamatiSpostata)
                                    End If
                                    RigaReso.QuantitaRottamatiSpostata += Quantita
                                ' A list whose configuration code matches none of the three
                                ' causali cannot be confirmed by this function.
                                Case Else
                                    Throw New Exception("er_configurazionelista_" & ObjLista.Chiave)
                            End Select
                            ' When a residual record exists for this return row and delivery row
                            ' (ChiaveRigaReso > 0), it is lowered by the moved quantity; when none
                            ' exists, the return row is still updated.
                            Dim ResiduoRigaReso As FunzioniResiComm.ResiduoRigaReso = FNResiComm.RecuperaResiduoRigaReso(DBdata, DBdataTran, RigaReso.ChiaveRiga, RigaDDTFor.Chiave)
                            If ResiduoRigaReso.ChiaveRigaReso > 0 Then
                                If Not FNResiComm.ModificaResiduoRigaReso(DBdata, DBdataTran, ResiduoRigaReso.ChiaveReso, ResiduoRigaReso.ChiaveRigaReso, ResiduoRigaReso.ChiaveDDTFor, ResiduoRigaReso.CodiceProdotto, ResiduoRigaReso.Quantita - Quantita, ResiduoRigaReso.ChiaveTestataLotto) Then Throw New Exception("er_ModificaResiduoRigaReso_" & ResiduoRigaReso.ChiaveRigaReso & "_" & ResiduoRigaReso.ChiaveDDTFor)
                            End If
                            ' Storing the row back into the cache makes the next delivery row,
                            ' pick or list row start from the updated Spostata counters, and lets
                            ' the final write loop persist them.
                            CauseRigheResoDaAggiornare(ChiaveRigaReso) = RigaReso
                            ' Lowering the pick's quantity means later delivery rows and later
                            ' return rows for this pick only receive what is left, as in the
                            ' example above.
                            PrelievoLista.Quantita -= Quantita
                        Next
                    Next
                Next
            Next
            'scorro le righe reso e modifico lo stato
            For Each ValueSet As DictionaryEntry In CauseRigheResoDaAggiornare
                ' Each cached return row is written exactly once, passing all its stored fields
                ' back with the three updated Spostata counters.
                RigaReso = ValueSet.Value
                If Not FNResiComm.ModificaRigaReso(DBdata, DBdataTran, RigaReso.ChiaveReso, RigaReso.ChiaveRiga, RigaReso.CodiceProdotto, RigaReso.Quantita, RigaReso.QuantitaRicevuta, RigaReso.QuantitaAMagazzino, RigaReso.QuantitaRottamati, RigaReso.QuantitaDaSistemare, RigaReso.Nota, RigaReso.Prezzo, RigaReso.QuantitaaMagazzinoSpostata, RigaReso.QuantitaRottamatiSpostata, RigaReso.QuantitaDaSistemareSpostata) Then Throw New Exception("er_ModificaRigaReso_" & RigaReso.ChiaveRiga)
            Next

            ' Second phase: each return named in the list's comma-separated ChiaviOrigine is
            ' re-read through the transaction, so the checks below see the rows just updated.
            Dim ChiaviCaricoReso As String() = ObjLista.ChiaviOrigine.Split(",")
            For Each ChiaveCaricoReso As String In ChiaviCaricoReso
                Dim tuttiProcessati As Boolean = True
                Dim TuttiChiusi As Boolean = True
                Dim ColRigheReso As ArrayList = FNResiComm.RecuperaRigheReso(DBdata, DBdataTran, ChiaveCaricoReso)
                If ColRigheReso Is Nothing Then Throw New Exception("er_RecuperaRigheReso_" & ChiaveCaricoReso)
                ' Stock-load lists originating from this commercial return; the list being
                ' confirmed is skipped by key in the check below, so only other lists count.
                Dim ColListeMovimentazione As ArrayList = RecuperaListeMovimentazioneDaOrigine(DBdata, DBdataTran, TipoListaMovimentazione.CaricoMagazzino, ChiaveCaricoReso, TipoListaChiaviOrigine.ResoCommerciale, True, False, "CHIAVE")
                If ColListeMovimentazione Is Nothing Then Throw New Exception("er_RecuperaListeMovimentazioneDaOrigine")
                For Each ListaMov As ListaMovimentazione In ColListeMovimentazione
                    'Se la riga lista deve ancora essere presa in considerazione e tra le righe della lista rientra la riga reso comunque processata 
                    If ListaMov.Chiave <> ObjLista.Chiave AndAlso ListaMov.StatoLista <> FunzioniMagazzino.StatoListaMovimentazione.Chiusa AndAlso ListaMov.StatoLista <> FunzioniMagazzino.StatoListaMovimentazione.InChiusura Then
                        TuttiChiusi = False
                        Exit For
                    End If
                Next
                For Each objRigaReso As FunzioniResiComm.RigaReso In ColRigheReso
                    ' A return is fully processed only when, on every row, the stock and repair
                    ' buckets are fully moved. The scrap bucket is checked too unless
                    ' AUTOROTTAMATI is present and parses as True; a value Boolean.Parse cannot
                    ' read raises an exception that fails the confirmation.
                    If objRigaReso.QuantitaAMagazzino > objRigaReso.QuantitaaMagazzinoSpostata OrElse objRigaReso.QuantitaDaSistemare > objRigaReso.QuantitaDaSistemareSpostata Then
                        tuttiProcessati = False
                        Exit For
                    ElseIf (Not ParamMagazzino.ContainsKey("AUTOROTTAMATI") OrElse Not Boolean.Parse(ParamMagazzino("AUTOROTTAMATI"))) AndAlso objRigaReso.QuantitaRottamati > objRigaReso.QuantitaRottamatiSpostata Then
                        tuttiProcessati = False
                        Exit For
                    End If
                Next
                ' Being fully processed takes priority, so the return goes to Controllato even
                ' while other lists are open. Otherwise it returns to Ricevuto only when no other
                ' list is still open; in the remaining case its state is left unchanged.
                If tuttiProcessati Then
                    'se non ci sono righe da lavorare il reso diventa controllato
                    If Not FNResiComm.CambiaStato(DBdataRead, DBdata, DBdataTran, ChiaveCaricoReso, FunzioniResiComm.StatoReso.Controllato, Nothing, "", True, 0) Then Throw New Exception("er_CambiaStato_" & ChiaveCaricoReso)
                ElseIf TuttiChiusi Then
                    'se non è stato processato a magazzino ma non ha più motivo di restare tra le liste lavorabili il reso torna a ricevuto
                    If Not FNResiComm.CambiaStato(DBdataRead, DBdata, DBdataTran, ChiaveCaricoReso, FunzioniResiComm.StatoReso.Ricevuto, Nothing, "", True, 0) Then Throw New Exception("er_CambiaStato_" & ChiaveCaricoReso)
                End If
            Next

            ConfermaListaMovimentazione_ResoComm = True
        Catch ex As Exception
            ' Every failure above ends here: the exception is logged with the current user and
            ' False is returned. Changes already sent through DBdataTran are not undone in this
            ' function, so the caller decides what happens to the transaction.
            Utility.LogRecord(ex, Login.Utente)
            ConfermaListaMovimentazione_ResoComm = False
        End Try
    End Function

    ''' <summary>
    ''' Loads each pick of the list onto job-order detail rows, writing one stock movement per
    ''' share. Rows with origin keys first fill existing reservations and then spread any excess;
    ''' rows without origin keys go to a per-product AGGIUNTIVI detail.
    ''' </summary>
    Public Function ConfermaListaMovimentazione_CaricoCommesse(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ObjLista As ListaMovimentazione, ByVal ListaRighe As ArrayList) As Boolean
        ConfermaListaMovimentazione_CaricoCommesse = False
        Try
            Dim FNCommessa As New FunzioniCommessa(Login)
            Dim FNProdotto As New FunzioniProdotti(Login)
            Dim ControlloOrdineDiCarico As Boolean = False
            ' The load mode is computed for sales orders; only CaricaResiduo and PrenotaResiduo
            ' turn on the final check that clears reservations on completed detail rows.
            Dim ParamOrdine As FunzioniCommessa.ModalitaCaricoInCommessa = FNCommessa.CalcolaModalitaCaricamentoQtaInCommessa(TipoOrdine.Vendita) 'può essere Vendita o acquisto
            If ParamOrdine = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaResiduo OrElse ParamOrdine = FunzioniCommessa.ModalitaCaricoInCommessa.PrenotaResiduo Then ControlloOrdineDiCarico = True
            ' Per pick, QtaPerCommessa holds the share each detail key receives, and
            ' QtaPrenotataPerCommessa holds the part of that share taken from the detail's
            ' reservation; both are cleared after the pick's movements are written.
            Dim QtaPerCommessa As New Generic.Dictionary(Of Integer, Decimal)
            Dim QtaPrenotataPerCommessa As New Generic.Dictionary(Of Integer, Decimal)
            ' Detail rows read through origin keys, keyed by detail key. Their QtaPrenotata is
            ' lowered in memory as picks consume it, so a later pick of the same detail sees only
            ' the reservation still free; the final check runs over these keys.
            Dim DettagliDaAggiornare As New Generic.Dictionary(Of Integer, FunzioniCommessa.DettaglioRigaCommessa)
            Dim Prodotti As New Generic.Dictionary(Of String, FunzioniProdotti.Prodotto) 'Codice, Prodotto
            Dim DettaglioRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = Nothing
            Dim Prodotto As FunzioniProdotti.Prodotto = Nothing
            Dim QtaAggiunta As Decimal = 0
            Dim QtaAll As Decimal = 0

            ' ChiaviOrigine is used as the job-order code. At least one job-order row must exist,
            ' and the first one becomes the parent of a newly inserted AGGIUNTIVI detail.
            Dim RigheCommessa As ArrayList = FNCommessa.RecuperaRigheCommessa(DBData, DBDataTran, ObjLista.ChiaviOrigine, False)
            If RigheCommessa Is Nothing OrElse RigheCommessa.Count = 0 Then Throw New Exception("er_RecuperaRigheCommessa_" & ObjLista.ChiaviOrigine)
            Dim RigaCommessa As FunzioniCommessa.RigaCommessa = RigheCommessa(0)
            'recupero un dettaglio riga commessa di tipo AGGIUNTIVI poichè lo userò per associare eventuali spazzature
            Dim DettaglioRigaAggiuntivi As FunzioniCommessa.DettaglioRigaCommessa = FNCommessa.RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ObjLista.ChiaviOrigine, "", "AGGIUNTIVI")
            'Se ancora non ho il dettaglio AGGIUNTIVI va inserito
            If Not DettaglioRigaAggiuntivi.Chiave > 0 Then
                ' A new AGGIUNTIVI parent detail is created with quantity 1 and then read back by
                ' its new key, so later calls use the stored record.
                Dim ChiaveDettaglioRiga As Integer = FNCommessa.InserisciDettaglioRigaCommessa(DBData, DBDataTran, ObjLista.ChiaviOrigine, RigaCommessa.Chiave, "", "AGGIUNTIVI", 1, False, False, "")
                If Not ChiaveDettaglioRiga > 0 Then Throw New Exception("er_InserisciDettaglioAggiunitivi_" & ObjLista.ChiaviOrigine)
                DettaglioRigaAggiuntivi = FNCommessa.RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglioRiga)
                If Not DettaglioRigaAggiuntivi.Chiave > 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_AGGIUNTIVI_" & ChiaveDettaglioRiga)
            End If

            ' Every movement below uses the causale whose behaviour is
            ' CaricoComponentiSuCommessaManuale; a blank code means none was found, and the
            ' confirmation fails before any stock movement is written.
            Dim CausaleMovimento As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, ComportamentoCausale.CaricoComponentiSuCommessaManuale)
            If (CausaleMovimento.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale.CaricoComponentiSuCommessaManuale)
            For Each RigaListaMov As RigaListaMovimentazione In ListaRighe
                ' Each product is read once per code and reused for later rows with the same code;
                ' its VoceDiCosto is carried onto each movement.
                If Prodotti.ContainsKey(RigaListaMov.CodiceProdotto) Then
                    Prodotto = Prodotti(RigaListaMov.CodiceProdotto)
                Else
                    Prodotto = FNProdotto.PrelevaProdotto(DBDataRead, RigaListaMov.CodiceProdotto, False, False)
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & RigaListaMov.CodiceProdotto)
                    Prodotti.Add(RigaListaMov.CodiceProdotto, Prodotto)
                End If

                'ragruppando per fornitore ho sicuramente un'unica origine con un'unica
                'riga commessa di tipo AGGIUNTIVI per tutti i prelievi
                Dim RigaCommessaAggiuntivi As New FunzioniCommessa.DettaglioRigaCommessa
                ' Rows with no origin keys are not tied to a reserved detail. They go onto a child
                ' of the AGGIUNTIVI detail for this product, found or created here, and the same
                ' blank test selects the Else branch for each pick below.
                If (RigaListaMov.ListaChiaviRigheOrigine & "").Trim = "" Then
                    'recupero il dettaglio commessa AGGIUNTIVI associato
                    RigaCommessaAggiuntivi = FNCommessa.RecuperaDettaglioRigaCommessa(DBData, DBDataTran, DettaglioRigaAggiuntivi.CodiceCommessa, DettaglioRigaAggiuntivi.Chiave, RigaListaMov.CodiceProdotto)
                    If Not RigaCommessaAggiuntivi.Chiave > 0 Then
                        'inserisco dettaglio commessa AGGIUNTIVI
                        Dim ChiaveDettaglioRigaAggiuntivi As Integer = FNCommessa.InserisciDettaglioRigaCommessa(DBData, DBDataTran, DettaglioRigaAggiuntivi.CodiceCommessa, DettaglioRigaAggiuntivi.ChiaveRigaCommessa, DettaglioRigaAggiuntivi.Chiave, RigaListaMov.CodiceProdotto, RigaListaMov.QuantitaCompletata, False, False, "")
                        If Not ChiaveDettaglioRigaAggiuntivi > 0 Then Throw New Exception("er_InserisciDettaglioAggiunitivi_" & ObjLista.ChiaviOrigine)
                        RigaCommessaAggiuntivi = FNCommessa.RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglioRigaAggiuntivi)
                        If Not RigaCommessaAggiuntivi.Chiave > 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveDettaglioRigaAggiuntivi)
                    End If
                End If

                ' Unlike the return function, picks here are read through DBData within
                ' DBDataTran.
                Dim PrelieviLista As ArrayList = RecuperaPrelieviListaMovimentazioneRaggruppate(DBData, DBDataTran, RigaListaMov.Chiave, "CHIAVE")
                If PrelieviLista Is Nothing Then Throw New Exception("er_RecuperaPrelieviListaMovimentazioneRaggruppate_" & RigaListaMov.Chiave)
                'scorro i prelievi ognuno generà una sua riga movimento
                For Each Prelievo As PrelievoListaMovimentazione In PrelieviLista
                    If (RigaListaMov.ListaChiaviRigheOrigine & "").Trim <> "" Then
                        ' QtaAll is what remains of this pick to place; reservations consume it
                        ' first, then any excess is spread evenly.
                        QtaAll = Prelievo.Quantita 'assegnamento la quantità da allocare in commessa
                        'prima soddisfo il prelievo con le righe commessa prenotata
                        Dim ColChiaveRigheComm As String() = RigaListaMov.ListaChiaviRigheOrigine.Split(",")
                        ' The For Each converts each split key from String to Integer, so a
                        ' non-numeric key raises an exception and fails the confirmation.
                        For Each ChiaveRiga As Integer In ColChiaveRigheComm
                            If DettagliDaAggiornare.ContainsKey(ChiaveRiga) Then
                                DettaglioRigaCommessa = DettagliDaAggiornare(ChiaveRiga)
                            Else
                                DettaglioRigaCommessa = FNCommessa.RecuperaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveRiga)
                                If Not DettaglioRigaCommessa.Chiave > 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ChiaveRiga)
                                DettagliDaAggiornare.Add(ChiaveRiga, DettaglioRigaCommessa)
                            End If
                            ' Each detail with a reservation takes up to its free QtaPrenotata, in
                            ' key order. For example, QtaAll 10 over details reserving 4 and 3
                            ' gives them 4 and 3, leaving QtaAll 3 for the even spread.
                            If DettaglioRigaCommessa.QtaPrenotata > 0 Then
                                QtaAggiunta = Math.Min(DettaglioRigaCommessa.QtaPrenotata, QtaAll)
                                If QtaPerCommessa.ContainsKey(ChiaveRiga) Then
                                    QtaPerCommessa(ChiaveRiga) += QtaAggiunta
                                Else
                                    QtaPerCommessa.Add(ChiaveRiga, QtaAggiunta)
                                End If
                                If QtaPrenotataPerCommessa.ContainsKey(ChiaveRiga) Then
                                    QtaPrenotataPerCommessa(ChiaveRiga) += QtaAggiunta
                                Else
                                    QtaPrenotataPerCommessa.Add(ChiaveRiga, QtaAggiunta)
                                End If
                                DettaglioRigaCommessa.QtaPrenotata -= QtaAggiunta
                                QtaAll -= QtaAggiunta
                                DettagliDaAggiornare(ChiaveRiga) = DettaglioRigaCommessa
                            End If
                            ' Once the pick is fully placed the remaining keys are skipped. The
                            ' spread below runs only after every key was visited, so every key in
                            ' QtaPerCommessa is always already in DettagliDaAggiornare.
                            If QtaAll = 0 Then Exit For
                        Next
                        ' The excess beyond reservations is spread over all origin keys of the
                        ' row, including those that just took reserved quantity.
                        If QtaAll > 0 Then
                            'la lista movimentazione è stata creata in fase di evasione o conferma ordine (in quelli con parametri CARICARESIDUO e PRENOTARESIDUO) e quindi la quantità in fase di editing è quella reale
                            'ridistribuisco la quantità spostata tra le RigaCommessa facenti capo all'origine della riga movimento
                            Dim RelazioniPerOrigine As Integer = Aggregate Key In RigaListaMov.ListaChiaviRigheOrigine.Split(",") Into Count()
                            ' Spread rule: every key gets QtaBase, the first Resto keys get one
                            ' more, and the key at position Resto also takes the fractional part.
                            ' For example, QtaAll 7.5 over 3 keys gives QtaBase 2; 7.5 Mod 3 =
                            ' 1.5, so Resto is 1 and RestoDecimale is 7.5-6-1 = 0.5. Key 1 gets 3,
                            ' key 2 gets 2.5 and key 3 gets 2, for a total of 7.5.
                            Dim QtaBase As Decimal = Math.Floor(QtaAll / RelazioniPerOrigine)
                            Dim Resto As Integer = Math.Floor(QtaAll Mod RelazioniPerOrigine)
                            Dim RestoDecimale As Decimal = QtaAll - (QtaBase * RelazioniPerOrigine) - Resto
                            Dim IndiceRiga As Integer = 0
                            Dim RigaConPiuResto As Integer = 0
                            ' Keys are walked in the same split order used for the count, so
                            ' IndiceRiga matches the position Resto; that position always exists
                            ' because Mod yields a value below the key count.
                            For Each ChiaveRiga As Integer In RigaListaMov.ListaChiaviRigheOrigine.Split(",")
                                If Not QtaPerCommessa.ContainsKey(ChiaveRiga) Then QtaPerCommessa.Add(ChiaveRiga, 0)
                                QtaPerCommessa(ChiaveRiga) += QtaBase
                                If IndiceRiga <= Resto - 1 Then QtaPerCommessa(ChiaveRiga) += 1
                                If IndiceRiga = Resto Then RigaConPiuResto = ChiaveRiga
                                IndiceRiga += 1
                            Next
                            ' RigaConPiuResto is only read when a fractional part exists, and in
                            ' that case it was always set during the walk.
                            If RestoDecimale > 0 Then QtaPerCommessa(RigaConPiuResto) += RestoDecimale
                        End If

                        ' One movement is written per detail share of this pick, tied to the
                        ' detail and its job order and placed at the pick's destination warehouse
                        ' and location; the detail's InCommessa quantity then rises by the same
                        ' share.
                        For Each ValueSet As KeyValuePair(Of Integer, Decimal) In QtaPerCommessa
                            DettaglioRigaCommessa = DettagliDaAggiornare(ValueSet.Key)
                            Dim ChiaveMovimento As Integer = InserisciMovimentoMagazzino(DBData, DBDataTran, Prelievo.MagazzinoDestinazione, Prodotto.Codice, CausaleMovimento, RigaListaMov.UM, ValueSet.Value, 0, ObjLista.DataMovimenti,
                                                                                         "", "", 0, DettaglioRigaCommessa.Chiave, 0, 0, "",
                                                                                         0, TipoDDT.Ingresso, 0, 0, "",
                                                                                         0, TipoOrdine.Vendita, 0, 0, TipoFattura.Vendita, "",
                                                                                         0, DettaglioRigaCommessa.CodiceCommessa, DettaglioRigaCommessa.Chiave, 0, Prodotto.VoceDiCosto,
                                                                                         0, 0, 0, 0, "",
                                                                                         "", Prelievo.UbicazioneDestinazione, RigaListaMov.Chiave)
                            If Not ChiaveMovimento > 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")
                            'aggiorno il record di MovimentoMag perchè oltre alla qtà carica il DettaglioRigaCommessa anche la qtà InCommessa
                            If Not FNCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, DettaglioRigaCommessa.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, ValueSet.Value) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & DettaglioRigaCommessa.Chiave)
                            ' The reserved part of the share moves from Prenotata to InCommessa on
                            ' the detail; redistributed quantity only raises InCommessa.
                            If QtaPrenotataPerCommessa.ContainsKey(ValueSet.Key) AndAlso Not FNCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, DettaglioRigaCommessa.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.Prenotata, -QtaPrenotataPerCommessa(ValueSet.Key)) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & DettaglioRigaCommessa.Chiave)
                        Next
                        ' Clearing after each pick stops one pick's shares from being written
                        ' again for the next pick.
                        QtaPerCommessa.Clear()
                        QtaPrenotataPerCommessa.Clear()
                    Else
                        ' Rows without origin keys load the whole pick onto the product's
                        ' AGGIUNTIVI child detail, with no reservation to consume.
                        Dim ChiaveMovimento As Integer = InserisciMovimentoMagazzino(DBData, DBDataTran, Prelievo.MagazzinoDestinazione, Prodotto.Codice, CausaleMovimento, RigaListaMov.UM, Prelievo.Quantita, 0, ObjLista.DataMovimenti,
                                                                                     "", "", 0, RigaCommessaAggiuntivi.Chiave, 0, 0, "",
                                                                                     0, TipoDDT.Ingresso, 0, 0, "",
                                                                                     0, TipoOrdine.Vendita, 0, 0, TipoFattura.Vendita, "",
                                                                                     0, RigaCommessaAggiuntivi.CodiceCommessa, RigaCommessaAggiuntivi.Chiave, 0, Prodotto.VoceDiCosto,
                                                                                     0, 0, 0, 0, "",
                                                                                     "", Prelievo.UbicazioneDestinazione, RigaListaMov.Chiave)
                        If Not ChiaveMovimento > 0 Then Throw New Exception("er_InserisciMovimentoMagazzino")
                        If Not FNCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, RigaCommessaAggiuntivi.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, Prelievo.Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_AGGIUNTIVO_" & RigaCommessaAggiuntivi.Chiave)
                    End If
                Next
            Next

            ' Only details reached through origin keys are checked; AGGIUNTIVI details are never
            ' in this dictionary.
            If ControlloOrdineDiCarico AndAlso DettagliDaAggiornare.Count > 0 Then
                Dim QtaMancante As Decimal = 0
                For Each ChiaveDettaglioComm As Integer In DettagliDaAggiornare.Keys
                    ' -1 is the failure value of the missing-quantity calculation; 0 means the
                    ' detail needs nothing more, so any reservation left on it is cleared.
                    QtaMancante = FNCommessa.CalcolaQtaMancanteSuDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglioComm, False)
                    If QtaMancante = -1 Then Throw New Exception("er_CalcolaQtaMancanteSuDettaglioRigaCommessa_" & ChiaveDettaglioComm)
                    If QtaMancante = 0 Then
                        'annullo la qta prenotata sulla riga commessa processata
                        If Not FNCommessa.ModificaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, ChiaveDettaglioComm, FunzioniCommessa.TipoQuantitaInCommessa.Prenotata, 0) Then
                            Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ChiaveDettaglioComm)
                        End If
                    End If
                Next
            End If


            ConfermaListaMovimentazione_CaricoCommesse = True
        Catch ex As Exception
            ' As in the return function, failures are logged with the user and reported only as
            ' False; nothing already written through DBDataTran is undone here.
            Utility.LogRecord(ex, Login.Utente)
            ConfermaListaMovimentazione_CaricoCommesse = False
        End Try
    End Function

End Class
