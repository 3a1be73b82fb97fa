' Confirms picking progress for a movement list tied to production orders. When the list arrives
' confirmed, it also books the picked quantities against job orders, production commitments and
' quality-control lots. A first pass pools each row's grouped pickings by route and drains the
' pools into the BOM lines the row came from. For each BOM line it loads components onto job
' orders and discharges non-traceable commitments. A second pass allocates each picking's lot to
' the remaining commitments of traceable products, and later steps delete unreferenced commitment
' pickings and reset reservations. The write calls receive the caller's connection and
' transaction, and any failure is logged and reported as False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports OfficeOpenXml.FormulaParsing.ExcelUtilities
Imports System.Web
Imports Ionic.Zip
Imports OfficeOpenXml

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' DBdataRead serves reads made outside the transaction. DBdata with DBdataTran serves reads
    ''' that must see this call's own writes, and is passed to every write call. ObjLista supplies
    ''' the programme keys, the movement date and the destination warehouse. ListaRighe holds
    ''' RigaListaMovimentazione rows. NewStatoLista is the state the list is moving to. The method
    ''' never lets an exception escape; it returns False instead.
    ''' </summary>
    Public Function SettaAvanzPrelievo_OrdPrz(ByRef DBdataRead As Odbc.OdbcConnection, _
                                              ByRef DBdata As Odbc.OdbcConnection, _
                                              ByRef DBdataTran As Odbc.OdbcTransaction, _
                                              ObjLista As ListaMovimentazione, _
                                              ListaRighe As ArrayList, _
                                              AvanzPrelievo As AvanzPrelievo, _
                                              Optional NewStatoLista As StatoListaMovimentazione = StatoListaMovimentazione.InApertura) As Boolean

        Try
            ' The parameter section is read once per call. Only the
            ' CONFERMALISTA_AGGIORNADISTINTAPROD key is used below; a missing or blank value
            ' leaves the flag False.
            Dim LetturaParam As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)

            ' Keeps the value the caller passed in. The parameter itself may be overwritten with
            ' Nessuno below, but the booking block further down tests this saved copy. So a
            ' confirmed list still books job-order and lot pickings even when no row has a
            ' completed quantity.
            Dim AvanzPrelievoLista As AvanzPrelievo = AvanzPrelievo

            Dim ConfermaListaAggiornaComponentiDistintaProduzione As Boolean = False
            ' Boolean.Parse accepts only True/False text, in any case and with surrounding spaces.
            ' Any other non-blank value throws, and the call ends in the catch returning False.
            If LetturaParam.ContainsKey("CONFERMALISTA_AGGIORNADISTINTAPROD") AndAlso (LetturaParam("CONFERMALISTA_AGGIORNADISTINTAPROD") & "").Trim() <> "" Then
                ConfermaListaAggiornaComponentiDistintaProduzione = Boolean.Parse(LetturaParam("CONFERMALISTA_AGGIORNADISTINTAPROD"))
            End If

            'Recupero chiavi ordine produzione
            Dim ObjFunzOrdiniProd As New FunzioniOrdiniProduzione(Login)
            Dim ObjFuntCQ As New FunzioniControlloQualita(Login)

            ' One row with a positive completed quantity is enough; rows at zero or below are
            ' ignored. With an empty ListaRighe the flag stays False.
            Dim TrovataQtaAvanzamento As Boolean = False
            For Each Riga As RigaListaMovimentazione In ListaRighe
                If Riga.QuantitaCompletata > 0 Then
                    TrovataQtaAvanzamento = True
                End If
            Next

            ' When nothing was completed, the progress sent to the production programmes becomes
            ' Nessuno, whatever the caller asked for.
            If Not TrovataQtaAvanzamento Then
                AvanzPrelievo = AvanzPrelievo.Nessuno
            End If

            'Imposto l'avanzamento
            'Recupero chiavi avanzamento
            If ObjLista.ChiaviOrigine <> "" Then
                ' ChiaviOrigine holds comma-separated programme keys; for example "12,15" updates
                ' programme 12, then programme 15. CInt throws on a blank or non-numeric piece,
                ' which ends the call with False.
                Dim ArrChiaviOrigine() As String = ObjLista.ChiaviOrigine.Split(",")
                Dim Count As Integer = 0
                While Count < ArrChiaviOrigine.Length
                    Dim ChiavePP As Integer = CInt(ArrChiaviOrigine(Count))

                    ' Every programme gets the same progress value. The first one that fails stops
                    ' the loop with an error naming its key, so later programmes are not updated
                    ' in this call.
                    If Not ObjFunzOrdiniProd.SettaAvanzamentoPrelievoProgrammaProduzione(DBdata, DBdataTran, ChiavePP, AvanzPrelievo) Then
                        Throw New Exception("er_SettaAvanzamentoPrelievoprogrammaProduzione_" & ChiavePP)
                    End If

                    Count = Count + 1
                End While
            End If


            ' Booking runs only when the incoming progress is ListaConfermata and the target state
            ' is InApertura, or any non-negative state other than Chiusa and InChiusura. In every
            ' other case the method returns True after the programme updates alone.
            If AvanzPrelievoLista = AvanzPrelievo.ListaConfermata AndAlso (NewStatoLista = StatoListaMovimentazione.InApertura OrElse
                                                                           (NewStatoLista > -1 AndAlso NewStatoLista <> StatoListaMovimentazione.Chiusa AndAlso NewStatoLista <> StatoListaMovimentazione.InChiusura)) Then
                'Inserisco prelievi su commessa e su impegni produzione
                Dim ObjFunzContCommesse As New FunzioniCommessa(Login)
                Dim ObjFunzArticoli As New FunzioniProdotti(Login)

                Dim ObjDistinta As New FunzioniOrdiniProduzione.DistintaOrdine
                Dim ObjOrdine As New FunzioniOrdiniProduzione.OrdineProduzione
                Dim ObjDettaglioCommessa As New FunzioniCommessa.DettaglioRigaCommessa
                Dim ObjProdotto As New FunzioniProdotti.Prodotto
                Dim ObjMagOrigine As New FunzioniMagazzino.Magazzino
                Dim ObjPrelievo As New PrelievoListaMovimentazione
                Dim ListaMagazzini As New Dictionary(Of String, Magazzino)
                Dim ListaPrelieviListaMov As ArrayList = Nothing

                ' DizLotti caches quality-control parameters per product code for the whole call
                ' and is shared by both passes, so each product's parameters are fetched once.
                Dim DizLotti As New Dictionary(Of String, FunzioniProdotti.ParametriControlloQualita)

                Dim PrmCQ As New FunzioniProdotti.ParametriControlloQualita

                'Recupero movimento causale su cui caricare il prodotto su commessa
                Dim CausaleMovCaricoSuCommessa As CausaliMovimentoMagazzino = RecuperaCausaleMovimentoDaComportamentoCausale(DBdataRead, ComportamentoCausale.CaricoComponentiSuCommessa)
                ' A blank code means no movement reason is configured for loading components onto
                ' a job order. The call stops here even if no row would have needed it.
                If (CausaleMovCaricoSuCommessa.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & ComportamentoCausale.CaricoComponentiSuCommessa)
                End If

                'Preleva commesse

                'Dizionario comprensivo di Magazzino Origine_Ubicazione Origine_Magazzino Destinazione_Ubicazione Destinazione
                'Come chiave e la qtaprelevata come valore
                Dim DizQuantitaPrelievi As New Dictionary(Of String, Decimal)
                ' Reused for the route key: origin warehouse, origin location, destination
                ' warehouse and destination location joined by underscores. Null parts become
                ' empty text through the & "" concatenation, e.g. W1_A3_W2_ when the destination
                ' location is empty.
                Dim Chiave As String = ""

                Dim CaricoSuCommessaIncrementale As Boolean = False
                '---Lettura parametro comportamento caricamento qta su commessa
                Dim ModalitaCaricoInCommessa As FunzioniCommessa.ModalitaCaricoInCommessa = ObjFunzContCommesse.CalcolaModalitaCaricamentoQtaInCommessa()
                ' CaricaResiduo and PrenotaResiduo both count as incremental loading. Only in that
                ' mode are the reservations of the touched job-order details re-checked at the
                ' end.
                If ModalitaCaricoInCommessa = FunzioniCommessa.ModalitaCaricoInCommessa.CaricaResiduo OrElse ModalitaCaricoInCommessa = FunzioniCommessa.ModalitaCaricoInCommessa.PrenotaResiduo Then
                    CaricoSuCommessaIncrementale = True
                End If

                '2018-04-16 Chiave commessa gestita come Chiave interna
                'Lista per recuperare ed aggironare le qtainTransito di tutte le commesse dopo la generazione dei movimenti di magazzino
                Dim ListaCommesseDaAggiornare As New HashSet(Of Integer)

                ' First pass: for each row, checks the warehouse and product. For rows derived
                ' from BOM lines, it then spreads the row's picked quantities over those BOM
                ' lines.
                For Each Riga As RigaListaMovimentazione In ListaRighe
                    ObjMagOrigine = New Magazzino
                    ' Warehouses are cached by trimmed code across rows, so each origin warehouse
                    ' is fetched once. A code that resolves to a blank Codice throws. Rows with a
                    ' blank origin warehouse skip the check.
                    If (Riga.MagazzinoOrigine & "").Trim() <> "" Then
                        If ListaMagazzini.ContainsKey((Riga.MagazzinoOrigine & "").Trim()) Then
                            ObjMagOrigine = ListaMagazzini.Item((Riga.MagazzinoOrigine & "").Trim())
                        Else
                            ObjMagOrigine = RecuperaInformazioniMazzino(DBdataRead, (Riga.MagazzinoOrigine & "").Trim())
                            If (ObjMagOrigine.Codice & "").Trim = "" Then
                                Throw New Exception("er_RecuperaInformazioniMazzino_" & (Riga.MagazzinoOrigine & "").Trim())
                            End If
                            ListaMagazzini.Add((Riga.MagazzinoOrigine & "").Trim(), ObjMagOrigine)
                        End If
                    End If

                    'Recupero Classe Valorizzazione Prodotti
                    ObjProdotto = ObjFunzArticoli.PrelevaProdotto(DBdataRead, Riga.CodiceProdotto, False, False)
                    ' The product is needed for its VoceDiCosto on the job-order movement; an
                    ' unknown code stops the call.
                    If (ObjProdotto.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & Riga.CodiceProdotto)
                    End If

                    '    'Inserisco Movimento di Magazzino per prelievo su Ubicazione di Lavoro della UbicazioneDestinazione
                    ListaPrelieviListaMov = RecuperaPrelieviListaMovimentazioneRaggruppate(DBdata, DBdataTran, Riga.Chiave, "CHIAVE")
                    ' Grouped pickings are read through the transaction, so quantities written
                    ' earlier in the same transaction are seen. An empty list is not an error; it
                    ' just leaves the pool empty, and the row books nothing.
                    If ListaPrelieviListaMov Is Nothing Then
                        Throw New Exception("er_RecuperaPrelieviListaMovimentazioneRaggruppate_" & Riga.Chiave)
                    End If


                    '20190201 - Errore qtamancante - 3002 - Inizio

                    'I movimenti li creo per ogni componente. 
                    'Se ho un movimento su una riga ed 15 componenti devo spcchettare la qautità del movimento per ogni singolo componente e generare un nuovo movimento (distribuzione quantità movimento sui componenti).
                    DizQuantitaPrelievi.Clear()
                    ' The pool sums picking quantities per route. Example: pickings W1_A_W2_B 5
                    ' and W1_A_W2_B 3 plus W1_C_W2_B 2 give two entries, 8 and 2. The pool is
                    ' cleared for each row, so quantities never carry over between rows.
                    For Each ObjPrelievo In ListaPrelieviListaMov
                        Chiave = (ObjPrelievo.MagazzinoOrigine & "") & "_" & (ObjPrelievo.UbicazioneOrigine & "") & "_" & (ObjPrelievo.MagazzinoDestinazione & "") & "_" & (ObjPrelievo.UbicazioneDestinazione & "")
                        If Not DizQuantitaPrelievi.ContainsKey(Chiave) Then
                            DizQuantitaPrelievi.Add(Chiave, ObjPrelievo.quantita)
                        Else
                            DizQuantitaPrelievi(Chiave) = DizQuantitaPrelievi(Chiave) + ObjPrelievo.quantita
                        End If
                    Next

                    Dim QtaDaPrelevareRiga As Decimal = Riga.QuantitaCompletata
                    Dim QtaDaPrelevaDistinta As Decimal = 0

                    'Se la riga proviene da una derivazione 
                    If Riga.ListaChiaviRigheOrigine <> "" Then
                        ' Only rows built from BOM lines distribute quantities in this pass. Other
                        ' rows fill only their own route pool.
                        Dim QtaDaPrelevaDistintaTotale As Decimal = 0
                        Dim QtaDaPrelevaDistintaTotaleRimanente As Decimal = 0

                        'Scorro le distinte che compongono la riga
                        Dim ArrChiaviOrigine() As String = Riga.ListaChiaviRigheOrigine.Split(",")
                        Dim ChiaveRigaDistinta As Integer
                        ' Each comma-separated piece is converted to Integer by the For Each, so a
                        ' non-numeric piece throws. BOM lines are served in the listed order, so
                        ' earlier lines get first claim on the pool.
                        For Each ChiaveRigaDistinta In ArrChiaviOrigine

                            'Recupero la distinta relativa alla riga della lista di movimentazione
                            ObjDistinta = ObjFunzOrdiniProd.RecuperaDistinta(DBdataRead, ChiaveRigaDistinta)
                            ' The BOM line and its order are read through DBdataRead, outside the
                            ' transaction; a non-positive key from either lookup means not found.
                            ' ObjOrdine keeps the last order read here, and the second pass and
                            ' the cleanup step reuse it.
                            If ObjDistinta.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaDistinta_" & ChiaveRigaDistinta)
                            End If

                            'Recupero dati riga Ordine
                            ObjOrdine = ObjFunzOrdiniProd.RecuperaRigaOrdineProduzione(DBdataRead, ObjDistinta.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If ObjOrdine.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ObjDistinta.ChiaveOrdine)
                            End If

                            'Ricavo qta movimento sulla distinta
                            'Ciclo su preliev avvenuti e recupero la quantita generata dalla chiave dello specifico
                            '    DizQuantitaPrelievi
                            'Prima parte della chiave e lo spxeciifco magazzino
                            For Each ObjPrelievo In ListaPrelieviListaMov
                                'Imposto la chiave del dizionario
                                Chiave = (ObjPrelievo.MagazzinoOrigine & "") & "_" & (ObjPrelievo.UbicazioneOrigine & "") & "_" & (ObjPrelievo.MagazzinoDestinazione & "") & "_" & (ObjPrelievo.UbicazioneDestinazione & "")
                                ' Routes already drained and removed are skipped. Several pickings
                                ' can share a route, so one pool entry may be reached more than
                                ' once for the same BOM line while it is still positive.
                                If DizQuantitaPrelievi.ContainsKey(Chiave) Then

                                    ' decremento fino a esaurimento distinta
                                    '
                                    ' Se la quantita prelevata e uguale zero passo al prelevento successivo

                                    QtaDaPrelevareRiga = DizQuantitaPrelievi.Item(Chiave)

                                    ' The share for a BOM line is the smaller of what the route
                                    ' still holds and the line's required quantity. For lines
                                    ' linked to a job-order detail, the share is recomputed
                                    ' against the unpicked part, Quantita - QuantitaPrelevata.
                                    ' Example: pool 8, Quantita 10, QuantitaPrelevata 6 gives
                                    ' min(8,10)=8, then min(8,4)=4.
                                    If DizQuantitaPrelievi.Item(Chiave) > 0 Then

                                        'INC000000764150 - Prelievi componenti su distinte di un commessa - Inizio
                                        'Imposto la quantita da prelevare come il minimo tra la qauntita del movimento e la quantità rimanente della distinta
                                        QtaDaPrelevaDistinta = Math.Min(DizQuantitaPrelievi.Item(Chiave), (ObjDistinta.Quantita))

                                        '20190813 - INC000003652758 - Prelievi Kanban su commesse - Inizio
                                        If QtaDaPrelevaDistinta > 0 AndAlso ObjDistinta.ChiaveDettaglioRigaCommessa > 0 Then

                                            '2017-04-19 -INC000000936446 - Prelievo su commessa duplicato - Fine
                                            QtaDaPrelevaDistinta = Math.Min(DizQuantitaPrelievi.Item(Chiave), (ObjDistinta.Quantita - ObjDistinta.QuantitaPrelevata))

                                            '2018-04-16 Chiave commessa gestita come Chiave interna
                                            ObjDettaglioCommessa = ObjFunzContCommesse.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, ObjDistinta.ChiaveDettaglioRigaCommessa)
                                            ' The detail is read through the transaction, so
                                            ' quantity changes already made in this call are
                                            ' visible.
                                            If ObjDettaglioCommessa.Chiave <= 0 Then
                                                Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & ObjDistinta.ChiaveDettaglioRigaCommessa)
                                            End If

                                            ' Touched details are revisited after all rows for the
                                            ' reservation reset; the HashSet holds each key once.
                                            If Not ListaCommesseDaAggiornare.Contains(ObjDettaglioCommessa.Chiave) Then
                                                ListaCommesseDaAggiornare.Add(ObjDettaglioCommessa.Chiave)
                                            End If

                                            'Prelevo la la quantita prelevata
                                            QtaDaPrelevaDistintaTotaleRimanente = QtaDaPrelevaDistinta

                                            '20190813 - INC000003652758 - Prelievi Kanban su commesse - Fine
                                            'Commessa Inserendo un movimento di magazzino in transito

                                            'Inserisco movimento di carico del componente su commessa 
                                            Dim ChiaveMovCaricoSuCommessa As Integer = InserisciMovimentoMagazzino(DBdata _
                                                                                                               , DBdataTran _
                                                                                                               , ObjPrelievo.MagazzinoDestinazione _
                                                                                                               , ObjDistinta.CodiceProdotto _
                                                                                                               , CausaleMovCaricoSuCommessa _
                                                                                                               , ObjDistinta.UnitaMisura _
                                                                                                               , QtaDaPrelevaDistinta _
                                                                                                               , DataMovimentiMag:=ObjLista.DataMovimenti _
                                                                                                               , ChiaveCommessa:=ObjDettaglioCommessa.Chiave _
                                                                                                               , TipoOrderOrigine:=TelnoVan.TelnoVan.TipoOrdine.Prelievo _
                                                                                                               , ChiaveTestataOrderOrigine:=ObjOrdine.Chiave _
                                                                                                               , NumeroOrderOrigine:=ObjOrdine.NumeroOrdine _
                                                                                                               , DataOrigineOrder:=ObjOrdine.DataOrdine _
                                                                                                               , CodiceCommessa:=ObjDettaglioCommessa.CodiceCommessa _
                                                                                                               , ChiaveDettaglioCommessa:=ObjDettaglioCommessa.Chiave _
                                                                                                               , VoceDiCosto:=ObjProdotto.VoceDiCosto _
                                                                                                               , MagazzinoOrigine:=ObjOrdine.Magazzino _
                                                                                                               , UbicazioneOrigine:=ObjPrelievo.UbicazioneDestinazione _
                                                                                                               , ChiaveListaMovimentazione:=Riga.Chiave)
                                            ' The load movement goes into the picking's
                                            ' destination warehouse, with the order's warehouse
                                            ' and the picking's destination location recorded as
                                            ' its origin. It is tagged with the order, the
                                            ' job-order detail and the list row. A non-positive
                                            ' key means the insert failed.
                                            If ChiaveMovCaricoSuCommessa <= 0 Then
                                                Throw New Exception("er_InserisciMovimentoMagazzino")
                                            End If

                                            'Aggiorno la qta in commessa 
                                            If Not ObjFunzContCommesse.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, _
                                                                                                             ObjDettaglioCommessa.Chiave, _
                                                                                                             FunzioniCommessa.TipoQuantitaInCommessa.InCommessa, _
                                                                                                             QtaDaPrelevaDistinta) Then
                                                ' Raising the InCommessa quantity by the same share
                                                ' records the component on the job-order detail; a
                                                ' False result stops the whole call.
                                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ObjDettaglioCommessa.Chiave)
                                            End If


                                            '-----
                                            'NOTA: 
                                            '-----
                                            'Nella procedura di conferma lista in magazzino 
                                            'è stata prevista la gestione della prenotazione delle qta prelevate prima del trasferimento a commessa (in corso di aggiunta)
                                            '------------------------------
                                            '20190813 - INC000003652758 - Prelievi Kanban su commesse - Fine
                                            If ObjDettaglioCommessa.QtaPrenotata > 0 Then

                                                'Eseguo aggiornamento riducendo la quantita prenotata
                                                If Not ObjFunzContCommesse.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, _
                                                                                                                 ObjDettaglioCommessa.Chiave, _
                                                                                                                 FunzioniCommessa.TipoQuantitaInCommessa.Prenotata, _
                                                                                                                 -(QtaDaPrelevaDistinta)) Then
                                                    ' Reaching here means the detail had a positive
                                                    ' reservation in the copy read before this movement.
                                                    ' The negated share is passed, so a share of 4
                                                    ' against 6 reserved leaves 2. The check uses that
                                                    ' earlier copy, not one refreshed after the
                                                    ' InCommessa update.
                                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ObjDettaglioCommessa.Chiave)
                                                End If

                                            End If
                                            '2017-04-19-INC000000936446 - Prelievo su commessa duplicato - Fine
                                        End If

                                        ' Quality-control parameters decide traceability. Only
                                        ' non-traceable products have their production commitment
                                        ' discharged here. Traceable ones are settled lot by lot
                                        ' in the second pass.
                                        If DizLotti.ContainsKey(Riga.CodiceProdotto) Then
                                            PrmCQ = DizLotti.Item(Riga.CodiceProdotto)
                                        Else
                                            'PRELIEVO parametri CQ su prodotto
                                            PrmCQ = ObjFunzArticoli.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdataRead, Riga.CodiceProdotto)
                                            DizLotti.Add(Riga.CodiceProdotto, PrmCQ)
                                        End If

                                        'Se prodotto non tracciabile
                                        'Scarico Impegni (non scarichiamo gli impegni prodotti tracciabili in questa procedura)
                                        If Not PrmCQ.Tracciabilita Then

                                            'Scarico Impegno con qtaprelevata in qtaevasa
                                            If Not ObjFunzOrdiniProd.AggiornaQuantitaImpegnataDistintaOrdnieProduzione(DBdata, DBdataTran, _
                                                                                                                       ObjDistinta, _
                                                                                                                       QtaDaPrelevaDistinta) Then
                                                Throw New Exception("er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_" & ObjDistinta.Chiave)
                                            End If

                                        End If

                                        ' The pool is drained by what this BOM line took.
                                        ' Exhausted routes are removed, so the ContainsKey test
                                        ' above skips them for the remaining BOM lines of the row.
                                        DizQuantitaPrelievi.Item(Chiave) = DizQuantitaPrelievi.Item(Chiave) - QtaDaPrelevaDistinta

                                        If DizQuantitaPrelievi.Item(Chiave) <= 0 Then
                                            DizQuantitaPrelievi.Remove(Chiave)
                                        End If
                                    End If
                                End If
                            Next

                        Next

                    End If
                Next

                ' Second pass over the same rows, after every job-order booking is done. Rows
                ' without BOM origin may get a new BOM line here, which makes them eligible for
                ' the lot allocation below.
                For Each Riga As RigaListaMovimentazione In ListaRighe

                    'Inserisco il componente prelevato nella distinta dell'ordine di produzione
                    If ConfermaListaAggiornaComponentiDistintaProduzione AndAlso (Riga.ListaChiaviRigheOrigine & "").Trim = "" Then
                        ' ObjOrdine still holds the last order read in the first pass. Only when
                        ' no order was read (key not positive) is it loaded from the production
                        ' programme, using the whole ChiaviOrigine text converted with CInt as the
                        ' programme key.
                        If ObjOrdine.Chiave <= 0 Then
                            Dim ObjProgramma As FunzioniOrdiniProduzione.ProgrammaProduzione = ObjFunzOrdiniProd.RecuperaProgrammaProduzione(DBdata, DBdataTran, CInt(ObjLista.ChiaviOrigine))
                            ObjOrdine = ObjFunzOrdiniProd.RecuperaRigaOrdineProduzione(DBdata, DBdataTran, ObjProgramma.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        End If

                        Dim ObjProdottoComponente As FunzioniProdotti.Prodotto = ObjFunzArticoli.PrelevaProdotto(DBdataRead, Riga.CodiceProdotto, False, False)
                        If (ObjProdottoComponente.Codice & "").Trim = "" Then
                            Throw New Exception("er_PrelevaProdotto_" & Riga.CodiceProdotto)
                        End If

                        ' Per-unit component quantity is completed quantity over order quantity;
                        ' e.g. 12 picked for an order of 4 gives 3 per unit. An order quantity of
                        ' zero makes the Decimal division throw, ending the call with False.
                        Dim QtaUnitariaComponente As Decimal = Riga.QuantitaCompletata / ObjOrdine.Quantita
                        Dim ChiaveComponente As Integer = ObjFunzOrdiniProd.InserisciComponenteDistitaOrdineProd(DBdata, DBdataTran, ObjOrdine.Chiave, "", 10, Riga.CodiceProdotto, _
                                                                                                                ObjProdottoComponente.Descrizione, Riga.MagazzinoDestinazione, ObjOrdine.LineaProduzione, "", _
                                                                                                                ObjOrdine.DataInizioProdEffettiva, 0, QtaUnitariaComponente, Riga.UM, Riga.QuantitaCompletata, _
                                                                                                                0, 0, "", 0, 0, "", False, 0)
                        ' The component is added to the order with the row's product, unit,
                        ' destination warehouse and full completed quantity; a non-positive key
                        ' means the insert failed.
                        If ChiaveComponente <= 0 Then
                            Throw New Exception("er_InserisciComponenteDistitaOrdineProd_" & ObjOrdine.Chiave)
                        End If

                        ' Storing the new BOM line key on the row lets the checks below treat the
                        ' row as BOM-derived. This way a traceable component just added also gets
                        ' its lot pickings allocated.
                        Riga.ListaChiaviRigheOrigine = CStr(ChiaveComponente)
                    End If

                    If DizLotti.ContainsKey(Riga.CodiceProdotto) Then
                        PrmCQ = DizLotti.Item(Riga.CodiceProdotto)
                    Else
                        'PRELIEVO parametri CQ su prodotto
                        PrmCQ = ObjFunzArticoli.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdataRead, Riga.CodiceProdotto)
                        DizLotti.Add(Riga.CodiceProdotto, PrmCQ)
                    End If

                    ' Non-traceable products skip lot allocation; their commitments are discharged
                    ' in the first pass when the row has BOM origin keys.
                    If Not PrmCQ.Tracciabilita Then
                        Continue For
                    End If

                    '''''''''''''''''' INIZIO --> INSERIMENTO PRELIEVI QUALORA NON FOSSE TRACCIABILITA MAS OLO AVENDOO LOTIIN DISTINTA ''''''''''''''''''''

                    If (Riga.ListaChiaviRigheOrigine & "").Trim = "" Then
                        ' Without BOM lines there is nothing to allocate lots to. With the
                        ' parameter flag off, rows that had no origin keys always stop here.
                        Continue For
                    End If

                    ' For each row, DizImpegniPrelevati gathers the pickings to write, keyed by
                    ' BOM line key and then by lot stock key. Several movements from the same lot
                    ' onto the same BOM line therefore merge into one record.
                    ' DizPrelevatoRichiestoDistinta holds each BOM line with Quantita reduced to
                    ' its still-unallocated requirement, shared by every movement of the row.
                    Dim DizImpegniPrelevati As New Dictionary(Of Integer, Dictionary(Of Integer, FunzioniControlloQualita.Prelievo))

                    'Recupero chiavi ordine produzione
                    Dim DizPrelevatoRichiestoDistinta As New Dictionary(Of Integer, FunzioniOrdiniProduzione.DistintaOrdine)

                    'Recupero Impegni prelevati e preparazione impegni da prelevare
                    ListaPrelieviListaMov = RecuperaPrelieviListaMovimentazioneRaggruppate(DBdata, DBdataTran, Riga.Chiave, "CHIAVE")
                    ' Re-read after the first pass, through the transaction.
                    If ListaPrelieviListaMov Is Nothing Then
                        Throw New Exception("er_RecuperaPrelieviListaMovimentazioneRaggruppate_" & Riga.Chiave)
                    End If

                    'Recupero prelievo in magazzino
                    'CQ FASE 2 - Re-Ingegnerizzazione - INC000000680109 - Mancato inserimento del prelievo da ordine di produzione - Inizio
                    For Each ObjPrelievo In ListaPrelieviListaMov

                        'Testata Lotto
                        Dim ObjTestataLotto As FunzioniControlloQualita.TestataLotto = ObjFuntCQ.RecuperaTestataLotto(DBdataRead, ObjPrelievo.ChiaveTestataLotto)
                        ' Each picking must name an existing lot header.
                        If ObjTestataLotto.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataLotto_" & ObjPrelievo.ChiaveTestataLotto)
                        End If

                        Dim ObjGiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = ObjFuntCQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, ObjTestataLotto.Chiave, ObjPrelievo.MagazzinoDestinazione)


                        Dim ChiaveLotto As Integer
                        ' The lot's stock record in the destination warehouse is created on first
                        ' use and then re-read. That way ObjGiacenzaLotto carries the stored key
                        ' used in every record below.
                        If ObjGiacenzaLotto.Chiave <= 0 Then

                            'Creo la giacenza del lotto nel magazzino di destinazione 
                            ChiaveLotto = ObjFuntCQ.InserisciGiacenzaLotto(DBdata, DBdataTran, ObjTestataLotto.Chiave, ObjTestataLotto.TipoLotto, ObjTestataLotto.LottoInterno, ObjTestataLotto.LottoEsterno, ObjTestataLotto.CodiceProdotto, ObjPrelievo.MagazzinoDestinazione)
                            If ChiaveLotto <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLotto_" & ObjTestataLotto.Chiave)
                            End If

                            ObjGiacenzaLotto = ObjFuntCQ.RecuperaGiacenzaLotto(DBdata, DBdataTran, ChiaveLotto)
                            If ObjGiacenzaLotto.Chiave <= 0 Then
                                Throw New Exception("er_Nuovo_RecuperaGiacenzaLotto_" & ChiaveLotto)
                            End If

                        End If

                        'Preparazione impegni da prelevare
                        Dim ArrChiaviOrigine() As String = Riga.ListaChiaviRigheOrigine.Split(",")
                        ' A movement is split over the BOM lines in listed order. Each line takes
                        ' as much as its remaining requirement allows, until the movement is used
                        ' up.
                        For Each ChiaveOrigine As Integer In ArrChiaviOrigine

                            'Recupero Prelievo Impegni effettuati su distinta di produzione
                            'Recupero Impegni prelevati dalla distinta
                            If Not DizPrelevatoRichiestoDistinta.ContainsKey(ChiaveOrigine) Then
                                ObjDistinta = ObjFunzOrdiniProd.RecuperaDistinta(DBdata, DBdataTran, ChiaveOrigine)
                                If ObjDistinta.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaDistinta_" & ChiaveOrigine)
                                End If

                                'Ricavo quantit avasa sulla distinta
                                Dim ChiaveLista As Integer = 0
                                Dim ListaPrelieviOrigine As ArrayList = ObjFuntCQ.RecuperaPrelievi(DBdata, DBdataTran, _
                                                                                                   FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno, _
                                                                                                   ObjDistinta.Chiave, ObjDistinta.Magazzino, ChiaveLista)
                                If ListaPrelieviOrigine Is Nothing Then
                                    Throw New Exception("er_RecuperaPrelieviDaChiavePrelievoOrigine_" & ObjDistinta.Chiave & "_" & FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno)
                                End If

                                Dim Prel As FunzioniControlloQualita.Prelievo
                                ' The cached requirement is Quantita minus every commitment
                                ' picking already recorded for the BOM line in its own warehouse,
                                ' and it is computed once per row. E.g. Quantita 10 with earlier
                                ' pickings of 3 and 2 leaves 5.
                                For Each Prel In ListaPrelieviOrigine

                                    'Aggiorno qta prelevata sulla distinta
                                    ObjDistinta.Quantita = ObjDistinta.Quantita - Prel.Quantita
                                Next

                                'Inserisco nel dizionario la distinta recuperate
                                'Eseguo decremento attuale del richiesto meno l'evaso
                                DizPrelevatoRichiestoDistinta.Add(ChiaveOrigine, ObjDistinta)
                            End If

                            'Dizionario Impegni Prelevati per Distinta che alla prima sincronizzazione dovrebbe risultare vuoto
                            ObjDistinta = DizPrelevatoRichiestoDistinta(ChiaveOrigine)

                            'Se la qta residua riga impegnata da prelevare risulta minore o uguale a zero allora esco perchè il pro lievo distinta è andato a buon fne
                            If ObjDistinta.Quantita <= 0 Then
                                ' A fully covered BOM line is skipped, and the movement passes on
                                ' to the next line.
                                Continue For
                            End If


                            'Verifica tracciabilità distinta residua degli impegni da prelevare ->Calcolo per ogni distinta lotti da prelevare
                            'Dizionario 1 <Chiave distinta, Dizionario 2<lotto prelevato, Prelievo>>
                            Dim ListaPrelDistinta As ArrayList = ObjFuntCQ.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdPrelievo, _
                                                                                            ObjDistinta.Chiave, ObjDistinta.Magazzino, ObjPrelievo.Chiave)
                            ' Earlier pickings tied to this BOM line and this movement's key are
                            ' subtracted from the movement's quantity before it is allocated.
                            If ListaPrelDistinta Is Nothing Then
                                Throw New Exception("er_RecuperaPrelieviDaChiavePrelievoOrigine_" & ObjDistinta.Chiave & "_" & FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdPrelievo)
                            End If

                            'Elimino gli impegni prelevati dal lotto 
                            Dim ObjPrelievoDistinta As FunzioniControlloQualita.Prelievo
                            For Each ObjPrelievoDistinta In ListaPrelDistinta
                                ObjPrelievo.Quantita = ObjPrelievo.Quantita - ObjPrelievoDistinta.Quantita
                            Next

                            ' Example: BOM lines needing 10 and 4, and a movement of 12. The first
                            ' line takes min(10,12)=10, leaving 2; the second takes min(4,2)=2,
                            ' leaving 0, and the loop exits. The cached requirement and the
                            ' movement both drop by the amount taken.
                            Dim QtaTracciataPrelevato As Decimal = Math.Min(ObjDistinta.Quantita, ObjPrelievo.Quantita)

                            ObjDistinta.Quantita = ObjDistinta.Quantita - QtaTracciataPrelevato
                            ObjPrelievo.Quantita = ObjPrelievo.Quantita - QtaTracciataPrelevato

                            DizPrelevatoRichiestoDistinta(ChiaveOrigine) = ObjDistinta

                            ' The same BOM line with the same lot stock adds to the existing
                            ' record. Otherwise a new commitment record is created. It points at
                            ' the lot stock both as lot and as origin, and at the movement through
                            ' ChiaveRiferimentoDestinazione.
                            If DizImpegniPrelevati.ContainsKey(ObjDistinta.Chiave) Then
                                If DizImpegniPrelevati.Item(ObjDistinta.Chiave).ContainsKey(ObjGiacenzaLotto.Chiave) Then

                                    'Incremento quantita prelievo sul lotto selezionato per la distinta
                                    Dim PrelProdImpegnoIncrementato As FunzioniControlloQualita.Prelievo = DizImpegniPrelevati.Item(ObjDistinta.Chiave).Item(ObjGiacenzaLotto.Chiave)
                                    PrelProdImpegnoIncrementato.Quantita = PrelProdImpegnoIncrementato.Quantita + QtaTracciataPrelevato
                                    ' Writing the record back keeps the dictionary current whether
                                    ' Prelievo is a class or a structure.
                                    DizImpegniPrelevati.Item(ObjDistinta.Chiave).Item(ObjGiacenzaLotto.Chiave) = PrelProdImpegnoIncrementato

                                Else
                                    'Aggiungo nuovo prelievo impegno per lotto
                                    Dim ObjPrelLotto As New FunzioniControlloQualita.Prelievo

                                    ObjPrelLotto.TipoDestinazionePrelievo = FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                                    ObjPrelLotto.ChiaveDestinazione = ObjDistinta.Chiave
                                    ObjPrelLotto.ChiaveLottoPrelievo = ObjGiacenzaLotto.Chiave
                                    ObjPrelLotto.CodiceProdotto = Riga.CodiceProdotto
                                    ObjPrelLotto.Quantita = QtaTracciataPrelevato
                                    ObjPrelLotto.DataPrelievo = ObjLista.DataMovimenti
                                    ObjPrelLotto.Magazzino = ObjPrelievo.MagazzinoDestinazione
                                    ObjPrelLotto.ChiavePrelievoOrigine = ObjGiacenzaLotto.Chiave
                                    ObjPrelLotto.ChiaveRiferimentoDestinazione = ObjPrelievo.Chiave

                                    DizImpegniPrelevati.Item(ObjDistinta.Chiave).Add(ObjGiacenzaLotto.Chiave, ObjPrelLotto)
                                End If
                            Else
                                'Aggiungo nuovo prelievo impegno per lotto e associo al documento origine
                                Dim ObjPrelLotto As New FunzioniControlloQualita.Prelievo

                                ObjPrelLotto.TipoDestinazionePrelievo = FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                                ObjPrelLotto.ChiaveDestinazione = ObjDistinta.Chiave
                                ObjPrelLotto.ChiaveLottoPrelievo = ObjGiacenzaLotto.Chiave
                                ObjPrelLotto.CodiceProdotto = Riga.CodiceProdotto
                                ObjPrelLotto.Quantita = QtaTracciataPrelevato
                                ObjPrelLotto.DataPrelievo = ObjLista.DataMovimenti
                                ObjPrelLotto.Magazzino = ObjPrelievo.MagazzinoDestinazione
                                ObjPrelLotto.ChiavePrelievoOrigine = ObjGiacenzaLotto.Chiave
                                ObjPrelLotto.ChiaveRiferimentoDestinazione = ObjPrelievo.Chiave

                                DizImpegniPrelevati.Add(ObjDistinta.Chiave, New Dictionary(Of Integer, FunzioniControlloQualita.Prelievo))
                                DizImpegniPrelevati.Item(ObjDistinta.Chiave).Add(ObjGiacenzaLotto.Chiave, ObjPrelLotto)

                            End If

                            ' A used-up movement stops the split. Later BOM lines keep their
                            ' remaining requirement for the row's next movement.
                            If ObjPrelievo.Quantita <= 0 Then
                                Exit For
                            End If
                        Next

                        ' Whatever the requirements could not absorb is spread over all the row's
                        ' BOM lines, regardless of what each still needs. Each line gets an equal
                        ' integer share, the first lines get one extra unit each for the integer
                        ' remainder, and any fractional part goes to a single line.
                        If ObjPrelievo.Quantita > 0 Then
                            'Se vi è ancora qta sul movimento 
                            'Lalogica con cui distribuire la rimanente sugli impegni prelevati è divisa in due parti   
                            'Passo 1 - Distribuzione uniforme del rimanente movimento
                            '- 1.1 Calcolo se il rimanente movimento è distribuibile uniformemente di tutto sugli impegni
                            '- 1.2 Calcolo il resto della distribuzione uniifore del movimento es: 10/3 = 3 con resto di 1 che andrà redistribuito proporzionalmente al richiesto degli impegni
                            'Passo 2 - Ridistribuzione proporzionale degli impegni rimasti
                            'Calcolo il numero di impegni che devono essere prelevati uniformente dal movimento
                            Dim NumeroImpegniAsplittare As Integer
                            ' The count is the number of comma-separated pieces in
                            ' ListaChiaviRigheOrigine, duplicates included.
                            NumeroImpegniAsplittare = Riga.ListaChiaviRigheOrigine.Split(",").Count()


                            'Calcolo la quota da prelevare uniformamente dal resto del movimento
                            Dim QuotaIntera As Decimal = Math.Floor(ObjPrelievo.Quantita / NumeroImpegniAsplittare)
                            ' Example with 10.5 over 3 lines: QuotaIntera = floor(3.5) = 3;
                            ' ResiduoQuotaIntera = floor(10.5 mod 3) = floor(1.5) = 1; the
                            ' fractional leftover ResiduoQuotaIntera2 = 10.5 - 9 - 1 = 0.5.
                            Dim ResiduoQuotaIntera As Integer = CInt(Math.Floor(ObjPrelievo.Quantita Mod NumeroImpegniAsplittare))

                            'Il residuo della divisone quota Intera lo distribuirò proporzionalmente in questo modo
                            ' - 20 Movimento diviso 3 impegni  di ugual richiesto ottermo come facevo prima 7
                            '                                                                               7                                
                            '                                                                               6
                            ' - 12 Movimento diviso 3 impegni --> 4
                            '                                                                               4
                            '                                                                               4

                            Dim ResiduoQuotaIntera2 As Decimal = ObjPrelievo.Quantita - (QuotaIntera * NumeroImpegniAsplittare) - ResiduoQuotaIntera
                            ' ResiduoQuotaIntera3 is the position of the current BOM line in the
                            ' list, starting at 0. ChiaveRifImpegno will name the line that takes
                            ' the fractional leftover.
                            Dim ResiduoQuotaIntera3 As Integer = 0
                            Dim ChiaveRifImpegno As Integer = 0


                            Dim ArrChiaviOrigineImpegni() As String = Riga.ListaChiaviRigheOrigine.Split(",")
                            ' Each BOM line gets QuotaIntera added to its record for this lot, and
                            ' the record is created when the line or the lot is new. After the
                            ' loop, every listed key has an entry for this lot.
                            For Each ChiaveOrigine As Integer In ArrChiaviOrigineImpegni

                                Dim PrelPerLotto As New FunzioniControlloQualita.Prelievo


                                If DizImpegniPrelevati.ContainsKey(ChiaveOrigine) Then
                                    If DizImpegniPrelevati.Item(ChiaveOrigine).ContainsKey(ObjGiacenzaLotto.Chiave) Then

                                        PrelPerLotto = DizImpegniPrelevati.Item(ChiaveOrigine).Item(ObjGiacenzaLotto.Chiave)
                                        PrelPerLotto.Quantita = PrelPerLotto.Quantita + QuotaIntera

                                    Else
                                        PrelPerLotto = New FunzioniControlloQualita.Prelievo
                                        PrelPerLotto.TipoDestinazionePrelievo = FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                                        PrelPerLotto.ChiaveDestinazione = ChiaveOrigine
                                        PrelPerLotto.ChiaveLottoPrelievo = ObjGiacenzaLotto.Chiave
                                        PrelPerLotto.CodiceProdotto = Riga.CodiceProdotto
                                        PrelPerLotto.Quantita = QuotaIntera
                                        PrelPerLotto.DataPrelievo = ObjLista.DataMovimenti
                                        PrelPerLotto.Magazzino = ObjPrelievo.MagazzinoDestinazione
                                        PrelPerLotto.ChiavePrelievoOrigine = ObjGiacenzaLotto.Chiave
                                        PrelPerLotto.ChiaveRiferimentoDestinazione = ObjPrelievo.Chiave

                                        DizImpegniPrelevati.Item(ChiaveOrigine).Add(ObjGiacenzaLotto.Chiave, PrelPerLotto)
                                    End If

                                Else

                                    PrelPerLotto = New FunzioniControlloQualita.Prelievo
                                    PrelPerLotto.TipoDestinazionePrelievo = FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                                    PrelPerLotto.ChiaveDestinazione = ChiaveOrigine
                                    PrelPerLotto.ChiaveLottoPrelievo = ObjGiacenzaLotto.Chiave
                                    PrelPerLotto.CodiceProdotto = Riga.CodiceProdotto
                                    PrelPerLotto.Quantita = QuotaIntera
                                    PrelPerLotto.DataPrelievo = ObjLista.DataMovimenti
                                    PrelPerLotto.Magazzino = ObjPrelievo.MagazzinoDestinazione
                                    PrelPerLotto.ChiavePrelievoOrigine = ObjGiacenzaLotto.Chiave
                                    PrelPerLotto.ChiaveRiferimentoDestinazione = ObjPrelievo.Chiave


                                    DizImpegniPrelevati.Add(ChiaveOrigine, New Dictionary(Of Integer, FunzioniControlloQualita.Prelievo))
                                    DizImpegniPrelevati.Item(ChiaveOrigine).Add(ObjGiacenzaLotto.Chiave, PrelPerLotto)
                                End If

                                ' Positions 0 to ResiduoQuotaIntera-1 get one extra unit. 20 over
                                ' 3 gives 6 each plus 1 for the first two, i.e. 7, 7, 6; 12 over 3
                                ' gives 4, 4, 4.
                                If ResiduoQuotaIntera3 <= ResiduoQuotaIntera - 1 Then
                                    PrelPerLotto.Quantita = PrelPerLotto.Quantita + 1
                                End If

                                ' The line at position ResiduoQuotaIntera, the first one without
                                ' an extra unit, is kept for the fractional leftover. The
                                ' remainder is always below N, so this position always exists. In
                                ' the 10.5 example the lines end at 4, 3.5 and 3.
                                If ResiduoQuotaIntera3 = ResiduoQuotaIntera Then
                                    ChiaveRifImpegno = ChiaveOrigine
                                End If

                                ResiduoQuotaIntera3 = ResiduoQuotaIntera3 + 1

                                ' Written back so the dictionary reflects the extra unit as well
                                ' as the equal share.
                                DizImpegniPrelevati.Item(ChiaveOrigine).Item(ObjGiacenzaLotto.Chiave) = PrelPerLotto

                            Next

                            ' Only a fractional leftover is added here. ChiaveRifImpegno was set
                            ' in the loop, and its record exists because the loop created one for
                            ' every line.
                            If ResiduoQuotaIntera2 > 0 Then
                                Dim PrelLottoRimanente As FunzioniControlloQualita.Prelievo = DizImpegniPrelevati.Item(ChiaveRifImpegno).Item(ObjGiacenzaLotto.Chiave)
                                PrelLottoRimanente.Quantita = PrelLottoRimanente.Quantita + ResiduoQuotaIntera2
                                DizImpegniPrelevati.Item(ChiaveRifImpegno).Item(ObjGiacenzaLotto.Chiave) = PrelLottoRimanente
                            End If

                        End If
                    Next
                    'Fine del prelievo lotto
                    'CQ FASE 2 - Re-Ingegnerizzazione - INC000000680109 - Mancato inserimento del prelievo da ordine di produzione - Fine

                    'salvo  prelievi impegni 
                    For Each kvp As KeyValuePair(Of Integer, Dictionary(Of Integer, FunzioniControlloQualita.Prelievo)) In DizImpegniPrelevati

                        ' Each merged record is stored once as a commitment picking for its BOM
                        ' line, carrying the movement key as its destination reference. A
                        ' non-positive key from InserisciPrelievo stops the call.
                        For Each kvpL As KeyValuePair(Of Integer, FunzioniControlloQualita.Prelievo) In kvp.Value
                            If ObjFuntCQ.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, _
                                 kvpL.Value.TipoDestinazionePrelievo, kvpL.Value.ChiaveDestinazione, False, _
                                 kvpL.Value.ChiaveLottoPrelievo, kvpL.Value.CodiceProdotto, kvpL.Value.Quantita, kvpL.Value.DataPrelievo, _
                                 kvpL.Value.Magazzino, kvpL.Value.ChiaveLottoPrelievo, 0, kvpL.Value.ChiaveRiferimentoDestinazione) <= 0 Then

                                Throw New Exception("er_InserisciPrelievo_" & ObjPrelievo.Chiave & "_" & kvpL.Key)
                            End If
                        Next
                    Next

                Next

                'Cancella eventuali prelievi prima della modifixa
                'Rimetto nello stato Prelevato gli impegni astratti associati alle distinte e ai CoLP
                If ConfermaListaAggiornaComponentiDistintaProduzione Then
                    ' With the flag on, cleanup scans every BOM line of ObjOrdine as the passes
                    ' above left it, i.e. the last order read or loaded.
                    Dim ListaDistinte As ArrayList = ObjFunzOrdiniProd.RecuperaDistinteOrdine(DBdata, DBdataTran, ObjOrdine.Chiave, "")
                    If ListaDistinte Is Nothing Then
                        Throw New Exception("er_RecuperaDistinteOrdine_" & ObjOrdine.Chiave)
                    End If

                    Dim chiamanteNonImgestibile As Boolean = False

                    Dim Distinta As FunzioniOrdiniProduzione.DistintaOrdine
                    For Each Distinta In ListaDistinte
                        'Elimino i prelievi impegni fatti su distinta
                        'ed associati alla lista di movimentazione corrente
                        Dim ListaPrelieviImpegnoDistinta As ArrayList = ObjFuntCQ.RecuperaPrelievi(DBdata, DBdataTran, _
                                                                                                   FunzioniControlloQualita.TipoDestinazionePrelievo.DistintaOrdineProdImpegno, _
                                                                                                   Distinta.Chiave, ObjLista.MagazzinoDestinazione, 0)

                        Dim PrelievoImp As FunzioniControlloQualita.Prelievo
                        ' Only commitment pickings in the list's destination warehouse with no
                        ' destination reference are deleted. The records written above carry the
                        ' movement key as reference, so they remain unless that key is zero.
                        For Each PrelievoImp In ListaPrelieviImpegnoDistinta
                            ' Riporto lo stato a prelevato degli impegni in distinta per prelevare tutto
                            If PrelievoImp.ChiaveRiferimentoDestinazione = 0 Then

                                If Not ObjFuntCQ.EliminaPrelievo(DBdataRead, DBdata, DBdataTran, _
                                                                 PrelievoImp.Chiave, True) Then
                                    Throw New Exception("er_EliminaPrelievo_" & ObjPrelievo.Chiave)
                                End If
                            End If
                        Next
                    Next
                End If

                ' Runs only in incremental loading mode, and only for job-order details touched in
                ' the first pass.
                If CaricoSuCommessaIncrementale AndAlso ListaCommesseDaAggiornare.Count > 0 Then

                    ' 20181122 - Se la qtamancante risulta zero il prenotato deve tornare a zero

                    Dim QtaMancanteDettaglioCommessa As Decimal = 0

                    For Each ChiaveDettaglioCommessa As Integer In ListaCommesseDaAggiornare

                        'Verificare se c'era qta rimanente da prelevare su commessa
                        QtaMancanteDettaglioCommessa = ObjFunzContCommesse.CalcolaQtaMancanteSuDettaglioRigaCommessa(DBdata, DBdataTran, ChiaveDettaglioCommessa, False)
                        ' -1 is the failure value of the shortage calculation and stops the call.
                        If QtaMancanteDettaglioCommessa = -1 Then
                            Throw New Exception("er_CalcolaQtaMancanteSuDettaglioRigaCommessa_" & ChiaveDettaglioCommessa)
                        End If


                        ' When nothing is left to pick on the detail, its reservation is set to 0
                        ' rather than reduced. This clears any reservation left after the
                        ' per-share decreases in the first pass.
                        If QtaMancanteDettaglioCommessa = 0 Then

                            If Not ObjFunzContCommesse.ModificaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, _
                                                                                             ChiaveDettaglioCommessa, _
                                                                                             FunzioniCommessa.TipoQuantitaInCommessa.Prenotata, _
                                                                                             0) Then
                                Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & ChiaveDettaglioCommessa)
                            End If

                        End If


                    Next


                End If


            End If

            ' True means every step ran; DBdataTran is not committed here.
            SettaAvanzPrelievo_OrdPrz = True
        Catch ex As Exception
            ' Any exception is logged with the current user and turned into False, including the
            ' er_ codes thrown above. The transaction is neither committed nor rolled back here,
            ' so the caller decides its outcome.
            Utility.LogRecord(ex, Login.Utente)
            SettaAvanzPrelievo_OrdPrz = False
        End Try

    End Function

End Class
