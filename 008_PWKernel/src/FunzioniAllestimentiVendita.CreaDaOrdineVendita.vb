' Creates a goods-preparation document from the rows of a sales order, and wraps a batch variant
' of the same work in its own transaction. The main function picks a number that is not yet in use
' from a counter, writes the header, copies the flagged order notes and adds one document row for
' each open order row that still has quantity left. While adding rows it totals packaging
' components for pallet weight and volume records and tracks stock that the ordered quantities
' would push below zero. If no row was added, the header is deleted again. Each failing step
' throws a coded message; the message is logged and the function returns -1.
Imports TelnoVan
Imports System.Xml.Serialization
Imports System.Data.Odbc
Imports System.Web
Imports Ionic.Zip
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniPegasoWeb

Partial Public Class FunzioniAllestimentiVendita
    ''' <summary>
    ''' Runs inside the caller's connection and transaction, and returns the new header key, or -1
    ''' on any failure. It also opens a second connection, DBDataTemp, on the same company database
    ''' but outside DBdataTran; that connection is used for notes, stock lookups, weight conversion
    ''' and pallet data.
    ''' </summary>
    Public Function CreaAllestimentoDaOrdineVendita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ObjOrdVen As FunzioniOrdiniVendita.TestataOrdineVendita, _
                AggiornaAvanzamentoTestataOrdineVendita As Boolean, ChiaviRigheOrdineVendita As String, TipoSped As String, AllAutoDaOrdinePerDDT As Boolean) As Integer
        ' Closed in the Finally block on every path, so an early throw cannot leave it open.
        Dim DBDataTemp As New OdbcConnection
        Dim ListaNote As ArrayList
        Try
            Dim FunzioniVen As New FunzioniOrdiniVendita(Login)
            Dim FunzioniPegaso As New FunzioniPegasoWeb(Login)
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzioniMagazzino As New FunzioniMagazzino(Login)
            Dim FunzioniProdotto As New FunzioniProdotti(Login)
            Dim FunzionePackingList As New FunzioniPackingList(Login)
            DBDataTemp.ConnectionString = Login.DBAziendaString
            DBDataTemp.Open()
            Dim DataCreazione As Integer
            ' The yyyyMMdd string is implicitly converted to an eight-digit integer, so the first
            ' four characters of its string form are the year. The counter calls below use that
            ' year.
            DataCreazione = DateTime.Now.ToString("yyyyMMdd")
            ' Settings read from this dictionary: CALCOLA_AUTO_DATA_SPED and TIPONOTIFICANEGATIVI.
            ' The whole dictionary is also passed to InserisciNotificaNegativi.
            Dim PreferenzeNUOVAFUNZALLESTIMENTI As Dictionary(Of String, String) = Utility.GetParameters("GestioneAllestimentiVendita", "", True)
            Dim GiacenzaProdottoAMagazzino As New FunzioniMagazzino.GiacenzaProdottoAMagazzino
            Dim GiacenzaProdottoAMagazzinoVecchiaTranche As New FunzioniMagazzino.GiacenzaProdottoAMagazzino
            ' Keyed "warehouse-product"; holds the running stock for that pair after each order
            ' quantity is subtracted.
            Dim MagQtaOrds As New Hashtable
            ' Same key as MagQtaOrds, but written only when the pair is first fetched. Later rows
            ' never rewrite it.
            Dim MagQtaOrdsUlteriori As New Hashtable
            ' Keyed by product alone, so it sums ordered quantities across every warehouse.
            Dim TabQtaGlobaliProdotti As New Hashtable
            ' Keyed by product; holds one semicolon-joined shortage record per product, and a
            ' later shortage for the same product overwrites the earlier one.
            Dim TabNegativiProodotto As New Hashtable
            Dim CausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBdataTran, ObjOrdVen.Causale)
            ' A blank code means the sale reason could not be read, and no document can be
            ' numbered without it.
            If (CausaleVen.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleVendita_" & ObjOrdVen.Causale)
            End If
            Dim ListaContatoriUsati As ArrayList = Nothing
            Dim NumAllest As String = ""
            If NumAllest Is Nothing OrElse NumAllest.Trim = "" Then
                Dim CampiContatore As Boolean = False
                ' Repeats until a number is found that ControllaNumeroAllestimentoVenditaUnivoco
                ' accepts. Each rejected number is written back to the counter, so the next
                ' calcolaNumDoc call returns a later value.
                While CampiContatore = False
                    NumAllest = FunzioniPegaso.calcolaNumDoc(DBdata, DBdataTran, "ALLVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVen.TipoCausale, CausaleVen.Codice, DataCreazione, "", Nothing, "", "", ListaContatoriUsati, True, AllAutoDaOrdinePerDDT)
                    ' In the automatic-from-order mode the ALLVEN counter is unlocked right after
                    ' each number is drawn instead of staying held.
                    If AllAutoDaOrdinePerDDT Then FunzioniPegaso.SbloccaContatore(DBdata, DBdataTran, False, "SessionID", "ALLVEN")
                    If NumAllest Is Nothing OrElse NumAllest.Trim = "" Then Throw New Exception("er_CalcolaNumDoc_ALLVEN_" & ObjOrdVen.Chiave)
                    CampiContatore = ControllaNumeroAllestimentoVenditaUnivoco(DBdata, DBdataTran, NumAllest, 0)
                    If CampiContatore = False Then
                        ' Advances the counter past the duplicate, for the year taken from
                        ' DataCreazione.
                        If SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumAllest, DataCreazione.ToString.Substring(0, 4), ListaContatoriUsati) = False Then
                            Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
                        End If
                    End If
                End While
            End If
            Dim ListaRigheOrdine As New ArrayList
            Dim ChiaveOrdineVendita As Integer
            ' An empty key list means every row of the order; otherwise only the listed rows are
            ' loaded, and those may belong to other orders (see the skip further down).
            If ChiaviRigheOrdineVendita = "" Then
                ListaRigheOrdine = FunzioniVen.RecuperaRigheOrdineVendita(DBdata, DBdataTran, ObjOrdVen.Chiave, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "", "", "", "", 0, 0)
            Else
                ListaRigheOrdine = FunzioniVen.RecuperaRigheOrdineVenditaDaChiaviRighe(DBdata, DBdataTran, ChiaviRigheOrdineVendita, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            End If
            Dim ScontoPagamento As Decimal
            ScontoPagamento = 0
            ' Only the first row is examined: either its order header is missing and the function
            ' throws, or its payment discount and order key are taken and the loop exits. With no
            ' rows, both stay 0.
            For Each RigaOrd As FunzioniOrdiniVendita.RigaOrdine In ListaRigheOrdine
                Dim TestataOrd As FunzioniOrdiniVendita.TestataOrdineVendita
                TestataOrd = FunzioniVen.RecuperaTestataOrdineVendita(DBdata, DBdataTran, RigaOrd.ChiaveOrdine)
                If TestataOrd.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataOrdineVendita_" & RigaOrd.ChiaveOrdine)
                Else
                    ScontoPagamento = TestataOrd.ScontoPagamento
                    ChiaveOrdineVendita = TestataOrd.Chiave
                    Exit For
                End If
            Next
            Dim DataSpedizioneCalcAutoDaRighe As DateTime = ObjOrdVen.DataOraSpedizione
            Dim CalcAutoDataSped As Boolean
            ' The setting must parse as a Boolean and be True; missing or unparsable text leaves
            ' the ship date taken from the order header.
            If PreferenzeNUOVAFUNZALLESTIMENTI.ContainsKey("CALCOLA_AUTO_DATA_SPED") AndAlso Boolean.TryParse(PreferenzeNUOVAFUNZALLESTIMENTI.Item("CALCOLA_AUTO_DATA_SPED").Trim, CalcAutoDataSped) AndAlso _
                    CalcAutoDataSped = True Then
                ' DateTime.MaxValue is a sentinel: it survives only if no row holds a valid
                ' yyyyMMdd date. Example: rows dated A and B with A earlier give A; rows with
                ' invalid dates are ignored.
                Dim DataSpedizioneMin As DateTime = DateTime.MaxValue
                For Each RigaOrd As FunzioniOrdiniVendita.RigaOrdine In ListaRigheOrdine
                    If Utility.IsDate(RigaOrd.DataSpedizione) AndAlso DateTime.ParseExact(RigaOrd.DataSpedizione, "yyyyMMdd", Nothing) < DataSpedizioneMin Then
                        DataSpedizioneMin = DateTime.ParseExact(RigaOrd.DataSpedizione, "yyyyMMdd", Nothing)
                    End If
                Next
                If Not DataSpedizioneMin = DateTime.MaxValue Then DataSpedizioneCalcAutoDaRighe = DataSpedizioneMin
            End If
            ' Default is StessoOrdineDiVendita. A non-blank carrier on the order header switches
            ' it to DaTestataOrdVendita, which also skips the carrier recalculation after the rows
            ' are added.
            Dim VettoreCalc As TelnoVan.TelnoVan.VettoreCalcolato = TelnoVan.TelnoVan.VettoreCalcolato.StessoOrdineDiVendita
            If Not ObjOrdVen.Vettore Is Nothing AndAlso Not ObjOrdVen.Vettore.Trim = "" Then VettoreCalc = TelnoVan.TelnoVan.VettoreCalcolato.DaTestataOrdVendita
            Dim CreaTestataAllest As Integer
            ' Writes the header with the order's parties, terms and carrier, plus many zero
            ' numeric fields. A positive return value is the new header key.
            CreaTestataAllest = CreaTestataAllestimentoVendita(DBdata, DBdataTran, NumAllest, DataCreazione, ObjOrdVen.IntestatarioOriginale, ObjOrdVen.ClienteFatturazione, _
                                                         ObjOrdVen.IndirizzoAlternativo, ObjOrdVen.Causale, ObjOrdVen.ModalitaPagamento, 0, ObjOrdVen.Valuta, ObjOrdVen.Magazzino, _
                                                         ObjOrdVen.ModalitaConsegna, ObjOrdVen.ModalitaSpedizione, ObjOrdVen.Vettore, TipoSped, ScontoPagamento, DataSpedizioneCalcAutoDaRighe, ObjOrdVen.DettagliRitiro, _
                                                         ObjOrdVen.AspettoBeni1, ObjOrdVen.AspettoBeni2, VettoreCalc, 0, 0, 0, 0, 0, 0, 0, 0, False, ObjOrdVen.BlkDDTInFat)
            If CreaTestataAllest <= 0 Then
                ' The counter lock is released before failing, so a failed header does not leave
                ' the counter held.
                If SbloccaContatore(DBdata, DBdataTran, True, "SessionID") = False Then Throw New Exception("er_SbloccaContatore")
                Throw New Exception("er_CreaTestataAllestimentoVendita")
            End If
            ' The counter is advanced only after the header exists, so the number counts as used
            ' only once it is actually taken.
            If SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumAllest, DataCreazione.ToString.Substring(0, 4), ListaContatoriUsati) = False Then
                Throw New Exception("er_SettaContatoreNumeroAllestimentoVendita")
            End If

            ' Uses the order key found on the first row, not ObjOrdVen.Chiave.
            If AggiungiFasciRitiroAAllestimento(DBDataTemp, DBdata, DBdataTran, CreaTestataAllest, 0, ChiaveOrdineVendita) = False Then
                Throw New Exception("er_AggiungiFasciRitiroAAllestimento_" & CreaTestataAllest)
            End If

            ' Read on DBDataTemp, outside the transaction. Nothing means the read failed, while an
            ' empty list simply copies no notes.
            ListaNote = FunzioniVen.RecuperaNoteTestataOrdineVendita(DBDataTemp, ObjOrdVen.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
            If ListaNote Is Nothing Then
                Throw New Exception("er_RecuperaNoteTestataOrdineVendita_" & ObjOrdVen.Chiave)
            Else
                For Each Nota As FunzioniCommenti.Nota In ListaNote
                    ' Only notes flagged for this document type are copied. The DDT, packing list,
                    ' invoice and transport flags are carried along so later documents can filter
                    ' them in turn.
                    If Nota.CampiCodice.Item("RIPORTAALLVEN") Then
                        If InserisciNotaTestataAllestimentoVendita(DBdata, DBdataTran, CreaTestataAllest, Nota.ParolaChiave, Nota.CampiCodice.Item("POSIZIONE"), Nota.CampiCodice.Item("RIPORTAALLVEN"), _
                                                                   Nota.CampiCodice.Item("ARGOMENTONOTA"), CInt(Nota.CampiCodice.Item("DATASCADENZA")), CInt(Nota.CampiCodice.Item("TIPONOTA")), Nota.Chiave, Nota.CampiCodice.Item("RIPORTADDTVEN"), _
                                                                   Nota.CampiCodice.Item("RIPORTAPKLIST"), Nota.CampiCodice.Item("RIPORTAFATVEN"), Nota.CampiCodice.Item("RIPORTADOCTRA")) = False Then
                            Throw New Exception("er_InserisciNotaTestataAllestimentoVendita_" & CreaTestataAllest)
                        End If
                    End If
                Next
            End If
            '-----------------------------------------------------------------------------------------------FINE NOTE
            Dim TipoProdottoImballo As String = "IM"
            ' Packaging product type defaults to "IM" and is replaced only by a non-blank company
            ' parameter.
            If Login.ParametriAziendali.ContainsKey("TIPOPRODOTTIIMBALLO") AndAlso (Login.ParametriAziendali("TIPOPRODOTTIIMBALLO") & "").trim <> "" Then
                TipoProdottoImballo = Login.ParametriAziendali("TIPOPRODOTTIIMBALLO")
            End If
            ' Caches products by trimmed code, so a component shared by several rows is fetched
            ' once.
            Dim HashTabProds As New Dictionary(Of String, FunzioniProdotti.Prodotto)
            ' Sums packaging quantity per trimmed component code across all added rows.
            Dim HashQtaCompImb As New Dictionary(Of String, Decimal) ''''''''GESTIONE MULTI-ALLESTIMENTO
            Dim ListaImballiRiga As ArrayList = Nothing ''''''''GESTIONE MULTI-ALLESTIMENTO
            Dim RigaImb As New FunzioniAllestimentiVendita.ImballoRigaAllestimento ''''''''GESTIONE MULTI-ALLESTIMENTO
            Dim ProdImb As New FunzioniProdotti.Prodotto ''''''''GESTIONE MULTI-ALLESTIMENTO
            ' Decides at the end whether the header is finished or deleted.
            Dim AlmenoUnaRiga As Boolean = False
            For Each RigaOrd As FunzioniOrdiniVendita.RigaOrdine In ListaRigheOrdine
                ' Rows of other orders fall through the empty branch and are skipped, as are
                ' settled rows.
                If RigaOrd.ChiaveOrdine <> ObjOrdVen.Chiave Then
                ElseIf Not RigaOrd.Saldato Then
                    ' Remaining quantity: for example, 10 ordered, 3 already prepared and 2
                    ' already billed give 5.
                    Dim Qta As Decimal = RigaOrd.Quantita - RigaOrd.QuantitaAllestimento - RigaOrd.QuantitaBollettazione
                    Dim QuantitaSulPallet As Decimal = RigaOrd.Quantita - RigaOrd.QuantitaAllestimento - RigaOrd.QuantitaBollettazione
                    ' Boolean.Parse throws on text that is not a Boolean; that exception ends in
                    ' the catch and the function returns -1.
                    If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso _
                        RigaOrd.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                        Dim ProdUM As FunzioniProdotti.UMProdotto = FunzioniProdotto.RecuperaUMProdottoDaProdUM(RigaOrd.Prodotto, RigaOrd.UMVendita, True, 0)
                        If ProdUM.UM Is Nothing OrElse ProdUM.UM.Trim = "" Then
                            Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & RigaOrd.Prodotto & "_" & RigaOrd.UMVendita)
                        Else
                            ' Scales the pallet quantity by the sales unit factor, for example 5
                            ' with a factor of 12 gives 60. Qta itself stays in the order unit.
                            QuantitaSulPallet *= ProdUM.Valore
                        End If
                    End If
                    Dim DataConsegnaUsare As Integer = RigaOrd.DataConsegnaRichiesta
                    ' A valid confirmed delivery date takes precedence over the requested one.
                    If Utility.IsDate(RigaOrd.DataConsegnaConfermata) Then DataConsegnaUsare = RigaOrd.DataConsegnaConfermata
                    ' Only packaging, advanced and product rows are copied; any other row type is
                    ' ignored.
                    If RigaOrd.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Imballo OrElse _
                        RigaOrd.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Avanzato OrElse _
                        RigaOrd.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                        ' Rows with nothing left, or with over-processed quantities (zero or
                        ' negative), add no row.
                        If Qta > 0 Then
                            Dim ChiaveRigaAlle As Integer = InserisciRigaAllestimento(DBdata, DBdataTran, CreaTestataAllest, NumAllest, DataCreazione, ObjOrdVen.IntestatarioOriginale, ObjOrdVen.ClienteFatturazione, _
                                            DataConsegnaUsare, RigaOrd.CausaleVendita, RigaOrd.Magazzino, RigaOrd.Valuta, RigaOrd.TipoProdotto, RigaOrd.TipoRiga, RigaOrd.Prodotto, RigaOrd.UnitaMisura, Qta, RigaOrd.Prezzo, RigaOrd.Sconto1, RigaOrd.Sconto2, RigaOrd.Sconto3, RigaOrd.Sconto4, RigaOrd.Sconto5,
                                             RigaOrd.Sconto6, RigaOrd.Sconto7, RigaOrd.Sconto8, RigaOrd.Sconto9, RigaOrd.ScontoNC, RigaOrd.Riferimenti, RigaOrd.DataRiferimenti, "", RigaOrd.CodiceIva, RigaOrd.ChiaveOrdine, RigaOrd.Chiave, _
                                            RigaOrd.Promozione, RigaOrd.DistintaBase, RigaOrd.Coupon, RigaOrd.Omaggio, True, True, RigaOrd.DescrizioneProdotto, FunzioniAllestimentiVendita.TipoConfezione.Singolo, False, RigaOrd.KKit, RigaOrd.Commessa, RigaOrd.UMVendita, _
                                                             QuantitaSulPallet, RigaOrd.PrezzoVendita)
                            If ChiaveRigaAlle <= 0 Then
                                Throw New Exception("er_InserisciRigaAllestimento")
                            Else
                                AlmenoUnaRiga = True
                                ' Reads back the packaging lines recorded for the new row, to
                                ' total its components.
                                ListaImballiRiga = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAlle)
                                If Not ListaImballiRiga Is Nothing AndAlso ListaImballiRiga.Count > 0 Then
                                    For Each RigaImb In ListaImballiRiga
                                        If Not (RigaImb.CodiceComponente & "").Trim = "" Then
                                            If HashTabProds.ContainsKey((RigaImb.CodiceComponente & "").Trim) Then
                                                ProdImb = HashTabProds.Item((RigaImb.CodiceComponente & "").Trim)
                                            Else
                                                ProdImb = FunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, RigaImb.CodiceComponente, False, False)
                                                If ProdImb.Codice Is Nothing OrElse ProdImb.Codice.Trim = "" Then
                                                    Throw New Exception("er_PrelevaProdotto_" & RigaImb.CodiceComponente)
                                                End If
                                                HashTabProds.Add((RigaImb.CodiceComponente & "").Trim, ProdImb)
                                            End If
                                            ' Only components whose product type matches the
                                            ' packaging type, ignoring case, are summed. For
                                            ' example, two rows each with 4 of one box give 8.
                                            If (ProdImb.TipoProdotto & "").Trim.Equals((TipoProdottoImballo & "").Trim, StringComparison.InvariantCultureIgnoreCase) Then
                                                If HashQtaCompImb.ContainsKey((RigaImb.CodiceComponente & "").Trim) Then
                                                    HashQtaCompImb.Item((RigaImb.CodiceComponente & "").Trim) += RigaImb.QuantitaImballi
                                                Else
                                                    HashQtaCompImb.Add((RigaImb.CodiceComponente & "").Trim, RigaImb.QuantitaImballi)
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                'IL CALCOLO IMBALLO DEIVE ESSERE FATTO SU TUTTE LE QTA ORD E NON SU QUELLE ALLESTITE
                                'GESTIONE MULTI-ALLESTIMENTO------------------------------------------------------------------------------------------InizioGestioneImballoDelleQuantita
                                Dim GestisciNegativi As Boolean = PreferenzeNUOVAFUNZALLESTIMENTI.ContainsKey("TIPONOTIFICANEGATIVI") AndAlso (PreferenzeNUOVAFUNZALLESTIMENTI.Item("TIPONOTIFICANEGATIVI") & "").Trim <> "" AndAlso CDbl(PreferenzeNUOVAFUNZALLESTIMENTI.Item("TIPONOTIFICANEGATIVI")) = 3 AndAlso _
                                    RigaOrd.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto
                                ' Stock tracking runs only when TIPONOTIFICANEGATIVI equals 3, and
                                ' only for product rows. CDbl throws on non-numeric text, which
                                ' also leads to -1.
                                If GestisciNegativi Then
                                    GiacenzaProdottoAMagazzino = Nothing
                                    GiacenzaProdottoAMagazzinoVecchiaTranche = Nothing

                                    ' The first time a warehouse-product pair is seen, its stock
                                    ' is read on DBDataTemp and stored in both tables under the
                                    ' same key.
                                    If MagQtaOrds.ContainsKey(RigaOrd.Magazzino & "-" & RigaOrd.Prodotto.Trim) Then
                                        GiacenzaProdottoAMagazzino = MagQtaOrds.Item(RigaOrd.Magazzino & "-" & RigaOrd.Prodotto.Trim)
                                    Else
                                        GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(DBDataTemp, RigaOrd.Magazzino, RigaOrd.Prodotto.Trim, Nothing, Nothing, Nothing, False)
                                        MagQtaOrds.Add(RigaOrd.Magazzino & "-" & RigaOrd.Prodotto.Trim, GiacenzaProdottoAMagazzino)
                                        MagQtaOrdsUlteriori.Add(RigaOrd.Magazzino & "-" & RigaOrd.Prodotto.Trim, GiacenzaProdottoAMagazzino)
                                    End If
                                    ' Subtracts the full ordered quantity, not the remaining Qta.
                                    ' For example, stock of 20 with rows for 15 and then 10 drops
                                    ' to -5 on the second row.
                                    GiacenzaProdottoAMagazzino.Quantita -= RigaOrd.Quantita
                                    GiacenzaProdottoAMagazzinoVecchiaTranche = MagQtaOrdsUlteriori.Item(RigaOrd.Magazzino & "-" & RigaOrd.Prodotto.Trim)
                                    MagQtaOrds.Item(RigaOrd.Magazzino & "-" & RigaOrd.Prodotto.Trim) = GiacenzaProdottoAMagazzino
                                    If TabQtaGlobaliProdotti.ContainsKey(RigaOrd.Prodotto.Trim) Then
                                        TabQtaGlobaliProdotti.Item(RigaOrd.Prodotto.Trim) += RigaOrd.Quantita
                                    Else
                                        TabQtaGlobaliProdotti.Add(RigaOrd.Prodotto.Trim, RigaOrd.Quantita)
                                    End If

                                    ' Once stock is negative, the record holds product, warehouse,
                                    ' the quantity from the first-fetched entry, and the total
                                    ' ordered for the product across warehouses.
                                    If GiacenzaProdottoAMagazzino.Quantita < 0 Then
                                        Dim QuantitaTotaleGlobaleCercata As Decimal = 0
                                        If TabQtaGlobaliProdotti.ContainsKey(RigaOrd.Prodotto.Trim) Then QuantitaTotaleGlobaleCercata = TabQtaGlobaliProdotti.Item(RigaOrd.Prodotto.Trim)
                                        If TabNegativiProodotto.ContainsKey(RigaOrd.Prodotto.Trim) Then
                                            TabNegativiProodotto.Item(RigaOrd.Prodotto.Trim) = RigaOrd.Prodotto & ";" & RigaOrd.Magazzino & ";" & GiacenzaProdottoAMagazzinoVecchiaTranche.Quantita & ";" & QuantitaTotaleGlobaleCercata & ";giacenzamagazzino"
                                        Else
                                            TabNegativiProodotto.Add(RigaOrd.Prodotto.Trim, RigaOrd.Prodotto & ";" & RigaOrd.Magazzino & ";" & GiacenzaProdottoAMagazzinoVecchiaTranche.Quantita & ";" & QuantitaTotaleGlobaleCercata & ";giacenzamagazzino")
                                        End If
                                    End If
                                End If
                                'GESTIONE MULTI-ALLESTIMENTO------------------------------------------------------------------------------------------FineGestioneImballoDelleQuantita
                            End If
                        End If
                    End If
                End If
            Next
            ' Only a document with at least one row is completed; otherwise its header is removed.
            If AlmenoUnaRiga Then
                If AggiornaTestataAllestimentoVendita(DBdata, DBdataTran, CreaTestataAllest, False, True, True) = False Then
                    Throw New Exception("er_AggiornaTestataAllestimentoVendita")
                End If
                ' One pallet weight and volume record per packaging component, with its summed
                ' quantity. Every key here was added to HashTabProds before it was summed, so the
                ' lookup always finds the product.
                For Each Chiave As String In HashQtaCompImb.Keys ''''''''GESTIONE MULTI-ALLESTIMENTO
                    ProdImb = HashTabProds.Item((Chiave & "").Trim)
                    Dim QuantitaImballo As Decimal = HashQtaCompImb.Item(Chiave)
                    ' The net weight is converted from the product's own weight unit before it is
                    ' stored.
                    Dim PesoNettoImballo As Decimal = Utility.ConversionePesoProdotti(DBDataTemp, ProdImb.UnitaMisuraPeso, ProdImb.Peso)
                    Dim Volume1Imballo As Decimal = ProdImb.Volume
                    Dim PesiPallet As Integer = FunzionePackingList.InserisciPesiVolumiPallet(DBDataTemp, DBdata, DBdataTran, CreaTestataAllest, FunzioniPackingList.DocPesiVolumiPallet.AllestimentoVendita, _
                            ProdImb.Codice, QuantitaImballo, ProdImb.DimensioniLun, ProdImb.DimensioniLar, ProdImb.DimensioniAlt, ProdImb.Dimensioni, Volume1Imballo, PesoNettoImballo, "", True)
                    If PesiPallet <= 0 Then Throw New Exception("er_InserisciPesivolumiPallet_" & CreaTestataAllest & "_" & Chiave)
                Next
                ' Whether the order's preparation progress is updated is left to the caller.
                If AggiornaAvanzamentoTestataOrdineVendita Then
                    If FunzioniVen.AggiornaAvanzamentoAllestimentoTestataOrdineVendita(DBdata, DBdataTran, ObjOrdVen.Chiave) = False Then
                        Throw New Exception("er_AggiornaAvanzamentoAllestimentoTestataOrdineVendita")
                    End If
                End If
                ' When the carrier did not come from the order header, it is recalculated from the
                ' new document now that its rows exist.
                If Not VettoreCalc = TelnoVan.TelnoVan.VettoreCalcolato.DaTestataOrdVendita Then
                    If AggiornaCalcoloVettore(DBdata, DBdataTran, CreaTestataAllest, TelnoVan.TelnoVan.VettoreCalcolato.DaTestataAllest) = False Then
                        Throw New Exception("er_AggiornaCalcoloVettore_" & CreaTestataAllest)
                    End If
                End If
                If TabNegativiProodotto.Count > 0 Then
                    ' The notification needs the full header, so it is re-read inside the
                    ' transaction.
                    Dim TestAllestNegativi As FunzioniAllestimentiVendita.TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, CreaTestataAllest)
                    If TestAllestNegativi.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & CreaTestataAllest)
                    Else
                        If InserisciNotificaNegativi(DBdata, DBdataTran, TabNegativiProodotto, TestAllestNegativi, PreferenzeNUOVAFUNZALLESTIMENTI) = False Then
                            Throw New Exception("er_InserisciNotificaNegativi")
                        End If
                    End If
                End If
            Else
                ' No row qualified, so the header, with any notes and pickup slots already added,
                ' is deleted to leave no empty document.
                If EliminaAllestimentoVendita(DBDataTemp, DBdata, DBdataTran, CreaTestataAllest) = False Then
                    Throw New Exception("er_EliminaAllestimentoVendita_" & CreaTestataAllest)
                End If
            End If
            DBDataTemp.Close()
            ' A positive header key signals success to the caller.
            CreaAllestimentoDaOrdineVendita = CreaTestataAllest
        Catch ex As Exception
            ' Errors are only logged here; any rollback is left to the caller, which owns
            ' DBdataTran.
            Utility.LogRecord(ex, Login.Utente)
            CreaAllestimentoDaOrdineVendita = -1
        Finally
            If DBDataTemp.State <> ConnectionState.Closed Then DBDataTemp.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the connection-and-transaction overload inside a transaction of its own: it commits
    ''' when that overload returns True and rolls back otherwise. AllestimentiCreati is passed
    ''' through by reference.
    ''' </summary>
    Public Function CreaAllestimentiDaRigheInTransito(Intestatario As String, ByRef AllestimentiCreati As ArrayList) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception so that the rollback in the catch block
            ' handles it.
            If CreaAllestimentiDaRigheInTransito(DBdata, DBDataTran, Intestatario, AllestimentiCreati) = False Then
                Throw New Exception("er_CreaAllestimentiDaRigheInTransito")
            Else
                DBDataTran.Commit()
                DBdata.Close()
                CreaAllestimentiDaRigheInTransito = True
            End If
        Catch ex As Exception
            ' The transaction is Nothing when the failure happened before BeginTransaction, for
            ' example if Open failed, so there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            CreaAllestimentiDaRigheInTransito = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
End Class
