' Confirms the arrival of a supplier delivery note inside a transaction that the caller owns. It
' first confirms an optional movement list and refuses the note while reception lists for it
' remain. It then marks the header as arrived and walks the merchandise rows. For each row it
' works out the warehouse to load, the collaudo warehouse and whether quality control applies,
' then writes paired unload/load warehouse movements or links the row to an existing movement and
' a free-pass quality check. Master data is read through the read connection and cached per call,
' while every write and every lot stock or movement lookup uses the transactional connection. Any
' failure is thrown, logged in the single Catch and reported as False, leaving commit or rollback
' to the caller.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTFornitore

    ''' <summary>
    ''' Returns True only when every eligible row has been processed, otherwise False after logging.
    ''' chiaveDDT selects the delivery note. dataArrivoEff is the effective arrival date written to
    ''' the header, to the optional movement list and to every movement. A ChiaveListaMov of zero or
    ''' less skips the list step. Triangolazione and FornitoreTriangolazione act only when the value
    ''' is SenzaOrdine, and AllaConfermaArrivo is only forwarded to TriangolazioneMerceFor.
    ''' DBDataTran is never committed or rolled back here, so a False result can leave partial
    ''' writes in the transaction.
    ''' </summary>
    Public Function ConfermaArrivo(ByRef DBData As OdbcConnection, _
                                   ByRef DBDataTran As OdbcTransaction, _
                                   ByRef DBDataRead As OdbcConnection, _
                                   ByVal chiaveDDT As Integer, _
                                   ByVal dataArrivoEff As Integer, _
                                   ByVal Triangolazione As FunzioniDDTFornitore.Triangolazione, _
                                   ByVal FornitoreTriangolazione As String, _
                                   ByVal AllaConfermaArrivo As Boolean, _
                                   ByVal ChiaveListaMov As Integer) As Boolean
        ' Every failure inside ends in the Catch below, including a NullReferenceException from an
        ' unexpected Nothing result. Callers therefore see only the Boolean, and the logged
        ' exception message (for example er_Liste_Aperte or er_ChiaveLotto_ with the row key)
        ' tells which step stopped the confirmation.
        Try
            ' All helper objects are built from the same Login, whose ParametriAziendali, Utente,
            ' ApplicazioneDelTab and ElementoCollegato are also read directly further down.
            Dim objMaga As New FunzioniMagazzino(Login)
            Dim objOrdAcq As New FunzioniOrdiniAcquisto(Login)
            Dim objOrdCl As New FunzioniOrdiniContoLavoro(Login)
            Dim objCtrlQ As New FunzioniControlloQualita(Login)
            Dim objFunzProd As New FunzioniProdotti(Login)
            Dim myOBJAnag As New FunzioniAnagrafiche(Login)
            ' Warehouse cache keyed by warehouse code and filled on first use. It is shared by the
            ' arrival, load and group-remapped warehouses, so each of those codes is fetched at
            ' most once per call. A fetch with an empty Codice aborts before anything is cached.
            ' The collaudo warehouse never goes through this cache.
            Dim arrMaga As New Dictionary(Of String, FunzioniMagazzino.Magazzino)
            ' Load warehouse of the current row. It is not reset between rows, but each of the
            ' three order branches assigns it before any use. Its code ends up in the row's
            ' MAGAZZINODESTINAZIONE and in the triangulation call.
            Dim objMagaRP As New FunzioniMagazzino.Magazzino
            ' Arrival warehouse of the current row, taken from the row's MagazzinoDestinazione,
            ' which the loop filter forces to equal the header arrival warehouse. Transfer-out
            ' movements are written against this code.
            Dim objMagaDest As New FunzioniMagazzino.Magazzino
            ' Order-row caches keyed by ChiaveRigaOrdine: arrROA holds purchase order rows and
            ' arrROCL conto lavoro rows. Several delivery rows pointing at one order row therefore
            ' read it only once.
            Dim arrROA As New Hashtable
            Dim objROA As New FunzioniOrdiniAcquisto.RigaOrdineAcquisto
            Dim arrROCL As New Hashtable
            Dim objROCL As New FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro
            ' Product and quality-parameter caches keyed by product code. A product lookup with an
            ' empty Codice aborts the call, while quality parameters are cached as returned,
            ' without a check.
            Dim arrProd As New Hashtable
            Dim objProd As New FunzioniProdotti.Prodotto
            Dim arrCQParamProd As New Hashtable
            Dim objCQParamProd As New FunzioniProdotti.ParametriControlloQualita
            ' objGIAC is the lot stock named by the row, objGIACCaric is the same lot in the
            ' collaudo warehouse, and objGIACDesti is the same lot in the load warehouse. Only
            ' objGIACDesti is renewed at the top of each row, because its key decides the
            ' CHIAVELOTTO saved on the row.
            Dim objGIAC As New FunzioniControlloQualita.GiacenzaLotto
            Dim objGIACCaric As New FunzioniControlloQualita.GiacenzaLotto
            Dim objGIACDesti As New FunzioniControlloQualita.GiacenzaLotto
            ' Configuration entries read once per call. Only the GRUPPOXCACOLOMAGA entry is
            ' consulted below; when it is present and not blank, every branch remaps the load
            ' warehouse through CalcoloMagazzinoDaGruppo.
            Dim objFunzSupp As Dictionary(Of String, String) = Utility.GetFunctions("GestioneDDTFornitore", "", True, False)
            'chiude la lista movimentazione anche se non ci fossero movimentazioni sulla stessa.
            If ChiaveListaMov > 0 Then
                ' The list must exist: a key of zero or less stops the whole confirmation before
                ' the delivery note header is touched.
                Dim objLista As FunzioniMagazzino.ListaMovimentazione = objMaga.RecuperaListaMovimentazione(DBData, DBDataTran, ChiaveListaMov)
                If objLista.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaListaMovimentazione_" & ChiaveListaMov)
                End If

                ' Every field is written back unchanged except the final date argument, which
                ' becomes the effective arrival date. The confirmed list is therefore dated like
                ' the movements written below.
                If Not objMaga.ModificaListaMovimentazione(DBData, DBDataTran,
                                                       objLista.Chiave,
                                                       objLista.Numero,
                                                       objLista.Data,
                                                       objLista.Descrizione,
                                                       objLista.Tipo,
                                                        objLista.MagazzinoOrigine,
                                                        objLista.MagazzinoDestinazione,
                                                       objLista.Magazziniere,
                                                       objLista.StatoLista,
                                                       objLista.Entita,
                                                       objLista.TipoChiaviOrigine,
                                                       dataArrivoEff) Then
                    Throw New Exception("er_ModificaListaMovimentazione_" & objLista.Chiave & "_" & dataArrivoEff)
                End If

                ' This runs before the open-list check that follows, so a list confirmed here is
                ' already in its confirmed state when that check queries the lists for this
                ' delivery note.
                If Not objMaga.ConfermaListaMovimentazione(DBDataRead, DBData, DBDataTran, ChiaveListaMov) Then
                    Throw New Exception("er_ConfermaListaMovimentazione_" & ChiaveListaMov)
                End If
            End If


            'controlla se la scheda movimentazione non è già presente delle chiavi origine relative al ddtfornitore
            Dim arrListeMovi As ArrayList = objMaga.RecuperaListeMovimentazioneDaOrigine(DBData, DBDataTran, FunzioniMagazzino.TipoListaMovimentazione.ControlloRicezione, chiaveDDT, FunzioniMagazzino.TipoListaChiaviOrigine.DDTFornitore, False, True, "CHIAVE")
            ' The lookup asks for reception-control lists whose origin is this supplier delivery
            ' note. Nothing and an empty list mean different things: Nothing is treated as a
            ' failed lookup and aborts with the list type, key and origin type in the message.
            If arrListeMovi Is Nothing Then
                Throw New Exception("er_RecuperaListeMovimentazioneDaOrigine_" & FunzioniMagazzino.TipoListaMovimentazione.ControlloRicezione & "_" & chiaveDDT & "_" & FunzioniMagazzino.TipoListaChiaviOrigine.DDTFornitore)
            End If

            ' Any list still found blocks the arrival confirmation entirely, so no header or row
            ' is modified while such a list exists.
            If arrListeMovi.Count > 0 Then
                Throw New Exception("er_Liste_Aperte")
            End If

            ' The header is read inside the transaction, and a key of zero or less means the
            ' delivery note does not exist. The fields read here, MaterialeInEntrata included,
            ' keep their pre-update values for the rest of the call.
            Dim objDDTT As TestataDDTFornitore = Me.RecuperaTestataDDTFornitore(DBData, DBDataTran, chiaveDDT)
            If objDDTT.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataDDTFornitore_" & chiaveDDT)
            End If
            'recupero causale per vedere il magazzino dove mi devo fermare se c'è il collaudo
            Dim objCausale As FunzioniAnagrafiche.CausaleAcquisto = myOBJAnag.RecuperaCausaleAcquisto(DBDataRead, objDDTT.Causale)

            ' The purchase causale decides three things below: the party type of the movements,
            ' which receipts skip quality control, and which movement causale is looked up when
            ' the goods already sit in the collaudo warehouse. A blank code means the causale was
            ' not found.
            If If(objCausale.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & objDDTT.Causale)
            End If

            ' Party type stamped on every movement together with the supplier. Receipts from a
            ' customer and customer returns are booked as CLIENTE; every other causale is booked
            ' as FORNITORE.
            Dim TipoAnaMovi As String = "FORNITORE"
            If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente OrElse objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente Then
                TipoAnaMovi = "CLIENTE"
            End If

            ' Set per row. The first value comes from the arrival warehouse and is then
            ' overwritten inside whichever order branch the row takes.
            Dim MagazzinoCollaudo As String = ""
            Dim objMagaCO As New FunzioniMagazzino.Magazzino
            'modifica testata ddt per mettersi al corrente delle triangolazioni e della data effettiva di arrivo
            If Not ModificaTestataDDTFornitore(DBData, DBDataTran, objDDTT.Chiave,
                                               objDDTT.NumeroDDT,
                                               objDDTT.DataDDT,
                                               dataArrivoEff,
                                               objDDTT.ModalitaPagamento,
                                               objDDTT.Cig,
                                               objDDTT.Cig,
                                               objDDTT.DataArrivo,
                                               dataArrivoEff,
                                               objDDTT.NotaSpedizione,
                                               MaterialeInEntrata.ArrivoConfermato,
                                               objDDTT.modCons,
                                               objDDTT.modSped,
                                               objDDTT.DataAccettazione,
                                               objDDTT.NumeroSpedizione,
                                               objDDTT.IdTrasporto,
                                               objDDTT.Colli,
                                               objDDTT.Pallet,
                                               0,
                                               True) Then
                ' The header update above writes the effective arrival date in two positions and
                ' the state ArrivoConfermato, carrying the other fields over from the header just
                ' read. It happens before any row is processed, so a later failure leaves this
                ' update pending in the caller's transaction.
                Throw New Exception("er_ModificaTestataDDTFornitore_" & chiaveDDT)
            End If

            '--> recupero le righe, qualità. inclusa con riferimento alle relative righe ordine.

            Dim righe As ArrayList = RecuperaRigheDDTFornitore(DBData, DBDataTran, objDDTT.Chiave, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, False, "", "", "", "")
            If Not righe.Count > 0 Then
                Throw New Exception("er_RecuperaRigheDDTFornitore_" & "RIGA7046" & "_" & objDDTT.Chiave)
            End If

            '--> setto la triangolazione e data effettiva di arrivo.
            objDDTT.Triangolazione = Triangolazione
            ' These assignments change only the in-memory header. They feed
            ' CalcolaCOQUFreePassRiceMerce, the outcome date given to
            ' SettaEsitoControlloQualitaLotti, and TriangolazioneMerceFor.
            objDDTT.DataArrivoEffettivo = dataArrivoEff

            '--> se è in accettazione, scarico dove inizialmente è stata scaricata la merce. (4)
            Dim magardestinazione As String = objDDTT.magaArrivoMerce
            If objDDTT.MaterialeInEntrata = FunzioniDDTFornitore.MaterialeInEntrata.InAccettazione Then
                magardestinazione = objDDTT.MagaAccettazione
            End If

            ' Rows are handled in the order returned. Each row is either skipped or completes all
            ' its writes before the next one starts, and the first failure stops the loop, so
            ' later rows are not touched.
            For Each objRiga As RigaDDT In righe

                ' The per-row warehouse and lot values are reset so that a row never inherits the
                ' collaudo warehouse or the load lot of the row before it.
                objMagaCO = Nothing
                MagazzinoCollaudo = ""
                objGIACDesti = New FunzioniControlloQualita.GiacenzaLotto
                ' Only merchandise rows whose destination equals the arrival warehouse move stock.
                ' Other rows are left exactly as stored, including their MAGAZZINODESTINAZIONE and
                ' CHIAVELOTTO.
                If objRiga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Merce Then Continue For
                If objRiga.MagazzinoDestinazione <> magardestinazione Then Continue For

                '------------------ CALCOLO MAGAZZINO COLLAUDO ---------------------------
                If arrCQParamProd.ContainsKey(objRiga.Prodotto) Then
                    objCQParamProd = arrCQParamProd(objRiga.Prodotto) 'recupera il parametro dall'hashtable che è allineato al prodotto in question
                Else
                    ' Quality parameters are fetched before the service check below, so a service
                    ' product still costs one lookup, which is then cached for later rows.
                    objCQParamProd = objFunzProd.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataRead, objRiga.Prodotto)
                    arrCQParamProd.Add(objRiga.Prodotto, objCQParamProd)
                End If

                If arrProd.ContainsKey(objRiga.Prodotto) Then
                    objProd = arrProd(objRiga.Prodotto)
                Else
                    ' The product is needed for its level and later for
                    ' CalcolaCOQUFreePassRiceMerce; a blank Codice means the code on the row is
                    ' unknown.
                    objProd = objFunzProd.PrelevaProdotto(DBDataRead, objRiga.Prodotto, False, False)
                    If If(objProd.Codice, "").Trim = "" Then
                        Throw New Exception("er_objProd_ " & objRiga.Prodotto)
                    End If
                    arrProd.Add(objRiga.Prodotto, objProd)
                End If

                ' Service products carry no stock, so such a row gets no movement, no row update
                ' and no triangulation.
                If objProd.LivelloProd = FunzioniProdotti.LivelloProdotto.Servizi Then
                    Continue For
                End If


                ' The arrival warehouse must exist in the warehouse registry, and its own collaudo
                ' setting is consulted first in the resolution below.
                If arrMaga.ContainsKey(objRiga.MagazzinoDestinazione) Then
                    objMagaDest = arrMaga.Item(objRiga.MagazzinoDestinazione)
                Else
                    objMagaDest = objMaga.RecuperaInformazioniMazzino(DBDataRead, objRiga.MagazzinoDestinazione)
                    If If(objMagaDest.Codice, "").Trim = "" Then
                        Throw New Exception("er_RecuperaInformazioniMazzino_" & objRiga.MagazzinoDestinazione)
                    End If
                    arrMaga.Add(objRiga.MagazzinoDestinazione, objMagaDest)
                End If

                ' Collaudo warehouse resolution, repeated in every branch: the warehouse's own
                ' magazzinoCollaudo wins, the company parameter MAGAZZINOCOLLAUDO is the fallback,
                ' and with neither the call fails. Example: a blank magazzinoCollaudo and a
                ' parameter CQ give CQ. Here the result is later replaced, but the checks still
                ' reject an arrival warehouse with no resolvable collaudo warehouse.
                If If(objMagaDest.magazzinoCollaudo, "").Trim <> "" Then
                    MagazzinoCollaudo = objMagaDest.magazzinoCollaudo
                ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                    MagazzinoCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
                Else
                    Throw New Exception("er_MAGAZZINOCOLLAUDO")
                End If

                ' The collaudo warehouse is read fresh for every row rather than through arrMaga,
                ' and an unknown code aborts.
                objMagaCO = objMaga.RecuperaInformazioniMazzino(DBDataRead, MagazzinoCollaudo)
                If If(objMagaCO.Codice, "").Trim = "" Then
                    Throw New Exception("er_objMagaCO_" & MagazzinoCollaudo)
                End If
                '------------------------------------------------------------------------------
                If objRiga.ChiaveRigaOrdine > 0 AndAlso objRiga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    If arrROCL.ContainsKey(objRiga.ChiaveRigaOrdine) Then
                        objROCL = arrROCL(objRiga.ChiaveRigaOrdine)
                    Else
                        ' The conto lavoro order row is cached only after its key has been checked
                        ' as positive, so a failed lookup is never stored.
                        objROCL = objOrdCl.RecuperaRigaOrdineContoLavoro(DBDataRead, objRiga.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If objROCL.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & objRiga.ChiaveRigaOrdine)
                        End If
                        arrROCL.Add(objRiga.ChiaveRigaOrdine, objROCL)
                    End If

                    'qui ho il magazzino su cui caricare
                    If arrMaga.ContainsKey(objROCL.Magazzino) Then
                        ' For conto lavoro rows the load warehouse is the one set on the order
                        ' row, not the destination on the delivery note.
                        objMagaRP = arrMaga.Item(objROCL.Magazzino)
                    Else
                        objMagaRP = objMaga.RecuperaInformazioniMazzino(DBDataRead, objROCL.Magazzino)
                        If If(objMagaRP.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaInformazioniMazzino_" & objROCL.Magazzino)
                        End If
                        arrMaga.Add(objROCL.Magazzino, objMagaRP)
                    End If

                    'personalizzazione: mette in correlazione una causale di acquisto con il gruppo del magazzino per calcolare il magga dove caricare
                    If objFunzSupp.ContainsKey("GRUPPOXCACOLOMAGA") AndAlso If(objFunzSupp("GRUPPOXCACOLOMAGA"), "").Trim <> "" Then
                        ' The remap happens after the order warehouse is known and before the
                        ' collaudo warehouse is chosen, so the collaudo setting of the remapped
                        ' warehouse is the one used. An empty result aborts, and the resulting
                        ' code is cached like any other warehouse.
                        Dim magac As String = CalcoloMagazzinoDaGruppo(DBData, DBDataTran, objMagaRP.Codice, objFunzSupp("GRUPPOXCACOLOMAGA"), arrMaga)
                        If If(magac, "").Trim = "" Then
                            Throw New Exception("er_CalcoloMagazzinoDaGruppo_" & magac & "_" & objFunzSupp("GRUPPOXCACOLOMAGA"))
                        End If

                        If arrMaga.ContainsKey(magac) Then
                            objMagaRP = arrMaga.Item(magac)
                        Else
                            objMagaRP = objMaga.RecuperaInformazioniMazzino(DBDataRead, magac)
                            If If(objMagaRP.Codice, "").Trim = "" Then
                                Throw New Exception("er_RecuperaInformazioniMazzino_" & magac)
                            End If
                            arrMaga.Add(magac, objMagaRP)
                        End If
                    End If

                    ' Second resolution, now from the load warehouse, and this is the value the
                    ' lot stock and movements below use. Example: arrival warehouse collaudo CQ1
                    ' and load warehouse collaudo CQ2 give CQ2.
                    If If(objMagaRP.magazzinoCollaudo, "").Trim <> "" Then
                        MagazzinoCollaudo = objMagaRP.magazzinoCollaudo
                    ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                        MagazzinoCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
                    Else
                        Throw New Exception("er_MAGAZZINOCOLLAUDO")
                    End If

                    objMagaCO = objMaga.RecuperaInformazioniMazzino(DBDataRead, MagazzinoCollaudo)
                    If If(objMagaCO.Codice, "").Trim = "" Then
                        Throw New Exception("er_objMagaCO_" & MagazzinoCollaudo)
                    End If

                    ' Quality control applies when the product's conto lavoro receiving plan is
                    ' not NoControllo and the causale is none of the three return types. Customer
                    ' and supplier returns therefore always take the direct path, while
                    ' ResoContoVisione can still go through control.
                    If objCQParamProd.ControlloQualita_RicezioneContoLavoro <> FunzioniControlloQualita.PianoIspezione.NoControllo _
                  AndAlso (objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente _
                           AndAlso objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore _
                           AndAlso objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt) Then
                        'devo vedere se il magazzino di destinazione prevede controllo qualità
                        'caso di scarico con carico su magaca e poi su collaudo
                        If Not objRiga.ChiaveLotto > 0 Then
                            ' The control path tracks stock per lot, so a row without a lot key
                            ' stops the confirmation; the direct path has no such requirement.
                            Throw New Exception("er_ChiaveLotto_" & objRiga.Chiave)
                        End If
                        ' The row's own lot stock supplies the lot header key and the lot identity
                        ' (type, internal and external lot, product) that is copied into any new
                        ' stock record below.
                        objGIAC = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, objRiga.ChiaveLotto)
                        If objGIAC.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaGiacenzaLotto_" & objRiga.ChiaveLotto)
                        End If

                        ' Finds the same lot header in the collaudo warehouse. A key of 0 means no
                        ' stock record exists yet, so one is inserted with the copied identity and
                        ' then re-read through the transaction, where the new record is visible.
                        objGIACCaric = objCtrlQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, MagazzinoCollaudo)
                        If objGIACCaric.Chiave = 0 Then 'in questo caso devo inserire una nuova giacenza
                            Dim CHIAVEGIAC As Integer = objCtrlQ.InserisciGiacenzaLotto(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objGIAC.TipoLotto, objGIAC.LottoInterno, objGIAC.LottoEsterno, objGIAC.CodiceProdotto, MagazzinoCollaudo)
                            If CHIAVEGIAC <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                            End If
                            objGIACCaric = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, CHIAVEGIAC)
                        End If
                        ' The same find-or-create runs for the load warehouse. No movement here
                        ' loads stock onto this record; its key is what goes into the row's
                        ' CHIAVELOTTO and into the triangulation.
                        objGIACDesti = objCtrlQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objMagaRP.Codice)
                        If objGIACDesti.Chiave = 0 Then 'in questo caso devo recuperare
                            Dim CHIAVEGIAC As Integer = objCtrlQ.InserisciGiacenzaLotto(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objGIAC.TipoLotto, objGIAC.LottoInterno, objGIAC.LottoEsterno, objGIAC.CodiceProdotto, objMagaRP.Codice)
                            If CHIAVEGIAC <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                            End If
                            objGIACDesti = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, CHIAVEGIAC)
                        End If

                        Dim CHIAVEMOVSCARICOARRIVO As Integer = 0
                        Dim CHIAVEMOVCARICOCO As Integer = 0
                        ' When the arrival warehouse differs from the collaudo warehouse, the
                        ' goods are moved: a transfer-out from the arrival warehouse on the row's
                        ' lot, then a load into collaudo on the collaudo lot record. When the two
                        ' are equal, the goods already sit in collaudo and only their existing
                        ' movement is looked up.
                        If objMagaDest.Codice <> objMagaCO.Codice Then
                            ' Each movement gets a default receiving location computed for its
                            ' warehouse and product from that warehouse's
                            ' UbicazioneDefaultRicezione.
                            Dim ubic As String = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaDest.Codice, objRiga.Prodotto, objMagaDest.UbicazioneDefaultRicezione)
                            ' The transfer-out carries the row supplier, the header number and
                            ' date, the conto lavoro order number and date, the row's commessa and
                            ' cost item, and the row lot keys. Its key must be positive because
                            ' the load below links to it.
                            CHIAVEMOVSCARICOARRIVO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                     objMagaDest.Codice, objRiga.Prodotto, _
                                                                                                     FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaScarico, _
                                                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                     dataArrivoEff, TipoAnaMovi, objRiga.Fornitore, objDDTT.Chiave, objRiga.Chiave, _
                                                                                                     objDDTT.NumeroDDT, objDDTT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, objROCL.NumeroOrdine, _
                                                                                                     objROCL.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, _
                                                                                                     0, 0, TipoFattura.Immediata, "", 0, _
                                                                                                     objRiga.CodiceCommessa, 0, 0, objRiga.VoceDiCosto, 0, objGIAC.Chiave, objGIAC.ChiaveTestataLotto, 0, "", "", ubic, 0)

                            If CHIAVEMOVSCARICOARRIVO <= 0 Then
                                Throw New Exception("er_kMovScaricoArrivo")
                            End If

                            ' Loads into collaudo are booked as a subcontractor receipt, except
                            ' under ResoContoVisione, which switches to the customer-return
                            ' behaviour.
                            Dim comportacau As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzista
                            'qui cambio il comportamento causale se è compreso nei tipi reso 
                            If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                                'vado comunque verso il cliente e ho finito.
                                comportacau = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                            End If

                            ubic = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaCO.Codice, objRiga.Prodotto, objMagaCO.UbicazioneDefaultRicezione)
                            ' The load passes the collaudo warehouse object, the header supplier
                            ' and the row's delivery number and date, and leaves the commessa
                            ' empty. It carries CHIAVEMOVSCARICOARRIVO, which ties it to the
                            ' transfer-out just written, and is booked on the collaudo lot record.
                            CHIAVEMOVCARICOCO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                     objMagaCO, objRiga.Prodotto, comportacau, _
                                                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                     dataArrivoEff, TipoAnaMovi, objDDTT.Fornitore, _
                                                                                                     objDDTT.Chiave, objRiga.Chiave, objRiga.NumeroDDT, objRiga.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, objROCL.NumeroOrdine, objROCL.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, _
                                                                                                     0, 0, TipoFattura.Immediata, "", 0, "", 0, CHIAVEMOVSCARICOARRIVO, objRiga.VoceDiCosto, _
                                                                                                     0, objGIACCaric.Chiave, objGIACCaric.ChiaveTestataLotto, 0, "", "", ubic, 0)

                            If CHIAVEMOVCARICOCO <= 0 Then
                                Throw New Exception("er_KMovCaricoCO")
                            End If
                        Else
                            ' Causale lookup precedence: a behaviour already set on the row wins;
                            ' otherwise the purchase causale type decides. For ordinary conto
                            ' lavoro receipts, a row with a commessa uses
                            ' RicezioneMerceTerzistaPerCommessa and one without uses
                            ' RicezioneMerceTerzista.
                            Dim objCausMovi As New FunzioniMagazzino.CausaliMovimentoMagazzino
                            If objRiga.ComportamentoCausale <> FunzioniMagazzino.ComportamentoCausale.NonImpostato Then
                                objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, objRiga.ComportamentoCausale)
                            Else
                                'ricalcolo e setto a seconda del tipo causale.
                                If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente OrElse objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                                    'qui dovrò andare al reso contoVisione
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore OrElse objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneResoFornitore)
                                Else
                                    If If(objRiga.CodiceCommessa, "").Trim <> "" Then
                                        objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzistaPerCommessa)
                                    Else
                                        objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzista)
                                    End If
                                End If
                            End If
                            ' An empty Codice means no movement causale is configured for the
                            ' chosen behaviour. The error message carries the purchase causale
                            ' code, not the behaviour.
                            If If(objCausMovi.Codice, "").Trim = "" Then
                                Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & objCausale.Codice)
                            End If
                            ' Finds the movement that already brought this row into the arrival
                            ' warehouse with that causale. Its key takes the place of the collaudo
                            ' load movement when the quality check is linked below.
                            Dim objmovidel As FunzioniMagazzino.MovimentoMagazzino = objMaga.RecuperaMovimentoControlloQualita(DBData, DBDataTran, objRiga, objMagaDest.Codice, objCausMovi.Codice)
                            If objmovidel.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaMovimentoControlloQualita_" & objRiga.Chiave)
                            End If
                            CHIAVEMOVCARICOCO = objmovidel.Chiave
                        End If

                        ' Even on the control path, a check record is written only when this
                        ' returns True. With False the stock still reaches collaudo, but no check
                        ' is created or linked.
                        Dim doCOQU As Boolean = CalcolaCOQUFreePassRiceMerce(DBDataRead, objRiga.TipoRiga, objRiga.TipoOrdine, objProd, objDDTT, objCQParamProd)
                        If doCOQU = True Then
                            'verifico che non già  ci sia un controllo qualità fatto.
                            Dim CHIAVECONTROLLOQ As Integer = 0
                            ' An existing subcontractor-receipt check on the collaudo lot record
                            ' is reused only while it has no outcome and uses the FreePass plan.
                            ' Any other record, or none at all, leads to a new check.
                            Dim objCQL As FunzioniControlloQualita.ControlloQualitaLotti = objCtrlQ.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBData, DBDataTran, objGIACCaric.Chiave, FunzioniControlloQualita.TipoControllo.RiceTerzista)
                            If objCQL.Chiave > 0 AndAlso objCQL.Esito = "" AndAlso objCQL.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then
                                CHIAVECONTROLLOQ = objCQL.Chiave
                                ' Every field is written back unchanged except the lot quantity,
                                ' which grows by this row's quantity. Example: an open check for
                                ' 40 plus a row of 10 becomes a check for 50.
                                If Not objCtrlQ.ModificaControlloQualitaLotti(DBData, DBDataTran, objCQL.Chiave, objCQL.NumeroControllo, objCQL.DataControllo, objCQL.Descrizione, objCQL.FaseControllo, objCQL.LivelloIspezione, objCQL.AQL, objCQL.QuantitaLotto + objRiga.Quantita, objCQL.QuantitaDaControllare, objCQL.QuantitaControllata, objCQL.QuantitaDifettosa, objCQL.PercDifetti, objCQL.Respinti, objCQL.Esito, objCQL.Osservazione, objCQL.NotaOsservazione, objCQL.Azione, objCQL.MagazzinoDestinazione, objCQL.StatoControllo, objCQL.Dipendente, objCQL.TipoControllo, objCQL.Nota) Then
                                    Throw New Exception("er_ModificaControlloQualitaLotti_" & objCQL.Chiave)
                                End If
                            Else
                                ' The new FreePass check sits on the collaudo lot record, is dated
                                ' with the header's DataMovimenti and covers the row quantity. Its
                                ' destination is the load warehouse, and its note is built from
                                ' the product code and the internal lot.
                                Dim nota As String = "Controllo ricezione merce prodotto: " & objGIACCaric.CodiceProdotto & " lotto n. " & objGIACCaric.LottoInterno
                                CHIAVECONTROLLOQ = objCtrlQ.InserisciControlloQualitaLotti(DBData, DBDataTran, objGIACCaric.ChiaveTestataLotto, objGIACCaric.Chiave, objDDTT.DataMovimenti, nota, "", "", 0, objRiga.Quantita, 0, objMagaRP.Codice, FunzioniControlloQualita.TipoControllo.RiceTerzista, FunzioniControlloQualita.PianoIspezione.FreePass, "")
                                If CHIAVECONTROLLOQ <= 0 Then
                                    Throw New Exception("er_InserisciControlloQualitaLotti")
                                End If
                            End If
                            ' Writes the check key into CHIAVECONTROLLOQ of the dt_maga_mov row
                            ' whose CHIAVE is the collaudo load movement, or the existing movement
                            ' found above. Anything other than exactly one updated row aborts.
                            Dim myFlagList As New Specialized.StringCollection
                            myFlagList.Add("CHIAVE=" & CHIAVEMOVCARICOCO)
                            If Not Utility.SetFlag(DBData, DBDataTran, "dt_maga_mov", CHIAVECONTROLLOQ, "CHIAVECONTROLLOQ", myFlagList) = 1 Then
                                Throw New Exception("er_CHIAVECONTROLLOQ_" & CHIAVECONTROLLOQ)
                            End If
                            ' Records outcome code A01 with the login's linked element and the
                            ' effective arrival date, so the check gets its outcome in the same
                            ' transaction as the receipt.
                            If Not objCtrlQ.SettaEsitoControlloQualitaLotti(DBDataRead, DBData, DBDataTran, CHIAVECONTROLLOQ, 0, "", "A01", "", "", 0, 0, "", Login.ElementoCollegato, objDDTT.DataArrivoEffettivo) Then
                                Throw New Exception("er_SettaEsitoControlloQualitaLotti_" & CHIAVECONTROLLOQ)
                            End If
                        End If
                    Else
                        ' Without quality control the goods skip collaudo: a transfer-out from the
                        ' arrival warehouse with zero lot keys, then a load into the load
                        ' warehouse linked to it. The pair is written even when the arrival and
                        ' load warehouses share a code.
                        Dim CHIAVEMOVSCARICOARRIVO As Integer = 0
                        Dim ubic As String = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaDest.Codice, objRiga.Prodotto, objMagaDest.UbicazioneDefaultRicezione)
                        CHIAVEMOVSCARICOARRIVO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                 objMagaDest.Codice, objRiga.Prodotto, _
                                                                                                 FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaScarico, _
                                                                                                 objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                 dataArrivoEff, TipoAnaMovi, objRiga.Fornitore, objDDTT.Chiave, objRiga.Chiave, _
                                                                                                 objDDTT.NumeroDDT, objDDTT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                 objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, objROCL.NumeroOrdine, _
                                                                                                 objROCL.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, _
                                                                                                 0, 0, TipoFattura.Immediata, "", 0, objRiga.CodiceCommessa, 0, _
                                                                                                 0, objRiga.VoceDiCosto, 0, 0, 0, 0, "", "", ubic, 0)

                        If CHIAVEMOVSCARICOARRIVO <= 0 Then
                            Throw New Exception("er_kMovScaricoArrivo")
                        End If
                        ' Same behaviour choice as on the control path: subcontractor receipt by
                        ' default, customer return under ResoContoVisione.
                        Dim comportacau As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.RicezioneMerceTerzista
                        'qui cambio il comportamento causale se è compreso nei tipi reso 
                        If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                            'vado comunque verso il cliente e ho finito.
                            comportacau = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                        End If
                        Dim CHIAVEMOVCARICOMAG As Integer = 0
                        ubic = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaRP.Codice, objRiga.Prodotto, objMagaRP.UbicazioneDefaultRicezione)
                        ' The load goes into the load warehouse with the header supplier, the
                        ' row's delivery number and date, and an empty commessa. Because the lot
                        ' keys are zero, objGIACDesti keeps its empty key and the row keeps its
                        ' own lot.
                        CHIAVEMOVCARICOMAG = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                     objMagaRP, objRiga.Prodotto, comportacau, _
                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                     dataArrivoEff, TipoAnaMovi, objDDTT.Fornitore, objDDTT.Chiave, objRiga.Chiave, objRiga.NumeroDDT, _
                                                                     objRiga.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, objROCL.NumeroOrdine, objROCL.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, _
                                                                     0, 0, TipoFattura.Immediata, "", 0, "", 0, CHIAVEMOVSCARICOARRIVO, objRiga.VoceDiCosto, _
                                                                     0, 0, 0, 0, "", "", ubic.Trim, 0)
                        If CHIAVEMOVCARICOMAG <= 0 Then
                            Throw New Exception("er_KMovCarico01")
                        End If

                    End If
                ElseIf objRiga.ChiaveRigaOrdine > 0 AndAlso objRiga.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.AcquistoFornitore Then
                    'cerco informazioni della riga di ordine.
                    If arrROA.ContainsKey(objRiga.ChiaveRigaOrdine) Then
                        objROA = arrROA(objRiga.ChiaveRigaOrdine)
                    Else
                        ' Purchase order rows follow the same flow as conto lavoro rows. The
                        ' warehouse and the order number and date come from the purchase order
                        ' row, and the purchase receiving QC parameter applies.
                        objROA = objOrdAcq.RecuperaRigaOrdineAcquisto(DBDataRead, objRiga.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If objROA.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & objRiga.ChiaveRigaOrdine)
                        End If
                        arrROA.Add(objRiga.ChiaveRigaOrdine, objROA)
                    End If

                    'qui ho il magazzino su cui caricare
                    If arrMaga.ContainsKey(objROA.Magazzino) Then
                        ' The purchase order row's warehouse is the load warehouse before any
                        ' group remapping.
                        objMagaRP = arrMaga.Item(objROA.Magazzino)
                    Else
                        objMagaRP = objMaga.RecuperaInformazioniMazzino(DBDataRead, objROA.Magazzino)
                        If If(objMagaRP.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaInformazioniMazzino_" & objROA.Magazzino)
                        End If
                        arrMaga.Add(objROA.Magazzino, objMagaRP)
                    End If


                    'personalizzazione: mette in correlazione una causale di acquisto con il gruppo del magazzino per calcolare il magga dove caricare
                    If objFunzSupp.ContainsKey("GRUPPOXCACOLOMAGA") AndAlso If(objFunzSupp("GRUPPOXCACOLOMAGA"), "").Trim <> "" Then
                        ' Remapping again precedes the collaudo resolution, so the remapped
                        ' warehouse's own collaudo setting takes effect.
                        Dim magac As String = CalcoloMagazzinoDaGruppo(DBData, DBDataTran, objMagaRP.Codice, objFunzSupp("GRUPPOXCACOLOMAGA"), arrMaga)
                        If If(magac, "").Trim = "" Then
                            Throw New Exception("er_CalcoloMagazzinoDaGruppo_" & magac & "_" & objFunzSupp("GRUPPOXCACOLOMAGA"))
                        End If

                        If arrMaga.ContainsKey(magac) Then
                            objMagaRP = arrMaga.Item(magac)
                        Else
                            objMagaRP = objMaga.RecuperaInformazioniMazzino(DBDataRead, magac)
                            If If(objMagaRP.Codice, "").Trim = "" Then
                                Throw New Exception("er_RecuperaInformazioniMazzino_" & magac)
                            End If
                            arrMaga.Add(magac, objMagaRP)
                        End If
                    End If

                    ' Collaudo warehouse for purchase rows, resolved from the possibly remapped
                    ' load warehouse with the same fallback to MAGAZZINOCOLLAUDO.
                    If If(objMagaRP.magazzinoCollaudo, "").Trim <> "" Then
                        MagazzinoCollaudo = objMagaRP.magazzinoCollaudo
                    ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                        MagazzinoCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
                    Else
                        Throw New Exception("er_MAGAZZINOCOLLAUDO")
                    End If

                    objMagaCO = objMaga.RecuperaInformazioniMazzino(DBDataRead, MagazzinoCollaudo)
                    If If(objMagaCO.Codice, "").Trim = "" Then
                        Throw New Exception("er_objMagaCO_" & MagazzinoCollaudo)
                    End If

                    ' Purchase receipts use ControlloQualita_RicezioneAcquisto, with the same
                    ' three return causali exempt from control.
                    If objCQParamProd.ControlloQualita_RicezioneAcquisto <> FunzioniControlloQualita.PianoIspezione.NoControllo _
                        AndAlso (objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente _
                                  AndAlso objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore _
                                  AndAlso objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt) Then
                        'devo vedere se il magazzino di destinazione prevede controllo qualità
                        'caso di scarico con carico su magaca e poi su collaudo
                        If Not objRiga.ChiaveLotto > 0 Then
                            Throw New Exception("er_ChiaveLotto_" & objRiga.Chiave)
                        End If
                        objGIAC = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, objRiga.ChiaveLotto)
                        If objGIAC.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaGiacenzaLotto_" & objRiga.ChiaveLotto)
                        End If

                        ' Find-or-create of the collaudo lot stock, identical to the conto lavoro
                        ' path; the inserted record is re-read inside the transaction.
                        objGIACCaric = objCtrlQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, MagazzinoCollaudo)
                        If objGIACCaric.Chiave = 0 Then 'in questo caso devo inserire una nuova giacenza
                            Dim CHIAVEGIAC As Integer = objCtrlQ.InserisciGiacenzaLotto(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objGIAC.TipoLotto, objGIAC.LottoInterno, objGIAC.LottoEsterno, objGIAC.CodiceProdotto, MagazzinoCollaudo)
                            If CHIAVEGIAC <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                            End If
                            objGIACCaric = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, CHIAVEGIAC)
                        End If

                        ' Find-or-create of the load warehouse lot stock, whose key later replaces
                        ' the row's CHIAVELOTTO.
                        objGIACDesti = objCtrlQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objMagaRP.Codice)
                        If objGIACDesti.Chiave = 0 Then 'in questo caso devo inserire una nuova giacenza
                            Dim CHIAVEGIAC As Integer = objCtrlQ.InserisciGiacenzaLotto(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objGIAC.TipoLotto, objGIAC.LottoInterno, objGIAC.LottoEsterno, objGIAC.CodiceProdotto, objMagaRP.Codice)
                            If CHIAVEGIAC <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                            End If
                            objGIACDesti = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, CHIAVEGIAC)
                        End If

                        Dim CHIAVEMOVSCARICOARRIVO As Integer = 0
                        Dim CHIAVEMOVCARICOCO As Integer = 0
                        If objMagaDest.Codice <> objMagaCO.Codice Then
                            Dim ubic As String = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaDest.Codice, objRiga.Prodotto, objMagaDest.UbicazioneDefaultRicezione)
                            ' This transfer-out differs from the conto lavoro one only in its
                            ' order data: the purchase order number and date, typed as
                            ' AcquistoFornitore.
                            CHIAVEMOVSCARICOARRIVO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                     objMagaDest.Codice, objRiga.Prodotto, _
                                                                                                     FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaScarico, _
                                                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                     dataArrivoEff, TipoAnaMovi, objRiga.Fornitore, objDDTT.Chiave, objRiga.Chiave, _
                                                                                                     objDDTT.NumeroDDT, objDDTT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, objROA.NumeroOrdine, _
                                                                                                     objROA.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoFornitore, _
                                                                                                     0, 0, TipoFattura.Immediata, "", 0, _
                                                                                                     objRiga.CodiceCommessa, 0, 0, objRiga.VoceDiCosto, 0, objGIAC.Chiave, objGIAC.ChiaveTestataLotto, 0, "", "", ubic, 0)
                            If CHIAVEMOVSCARICOARRIVO <= 0 Then
                                Throw New Exception("er_kMovScaricoArrivo")
                            End If
                            ' Purchase loads into collaudo default to AcquistoConOrdine, again
                            ' switched to the customer-return behaviour under ResoContoVisione.
                            Dim comportacau As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdine
                            'qui cambio il comportamento causale se è compreso nei tipi reso 
                            If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                                'vado comunque verso il cliente e ho finito.
                                comportacau = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                            End If
                            ubic = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaCO.Codice, objRiga.Prodotto, objMagaCO.UbicazioneDefaultRicezione)
                            ' The collaudo load is linked to the transfer-out and booked on the
                            ' collaudo lot record, with the purchase order references.
                            CHIAVEMOVCARICOCO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                     objMagaCO, objRiga.Prodotto, comportacau, _
                                                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                     dataArrivoEff, TipoAnaMovi, objDDTT.Fornitore, _
                                                                                                     objDDTT.Chiave, objRiga.Chiave, objRiga.NumeroDDT, objRiga.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, objROA.NumeroOrdine, objROA.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoFornitore, _
                                                                                                     0, 0, TipoFattura.Immediata, "", 0, "", 0, CHIAVEMOVSCARICOARRIVO, objRiga.VoceDiCosto, _
                                                                                                     0, objGIACCaric.Chiave, objGIACCaric.ChiaveTestataLotto, 0, "", "", ubic, 0)

                            If CHIAVEMOVCARICOCO <= 0 Then
                                Throw New Exception("er_KMovCaricoCO")
                            End If
                        Else
                            Dim objCausMovi As New FunzioniMagazzino.CausaliMovimentoMagazzino
                            If objRiga.ComportamentoCausale <> FunzioniMagazzino.ComportamentoCausale.NonImpostato Then
                                objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, objRiga.ComportamentoCausale)
                            Else
                                'ricalcolo e setto a seconda del tipo causale.
                                If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente OrElse objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                                    'qui dovrò andare al reso contoVisione
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore OrElse objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneResoFornitore)
                                Else
                                    ' For purchase rows the ordinary fallback is
                                    ' AcquistoConOrdine, with no commessa distinction.
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdine)
                                End If
                            End If
                            If If(objCausMovi.Codice, "").Trim = "" Then
                                Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & objCausale.Codice)
                            End If
                            ' The existing arrival movement becomes the movement that receives the
                            ' check key below.
                            Dim objmovidel As FunzioniMagazzino.MovimentoMagazzino = objMaga.RecuperaMovimentoControlloQualita(DBData, DBDataTran, objRiga, objMagaDest.Codice, objCausMovi.Codice)
                            If objmovidel.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaMovimentoControlloQualita_" & objRiga.Chiave)
                            End If
                            CHIAVEMOVCARICOCO = objmovidel.Chiave
                        End If

                        Dim doCOQU As Boolean = CalcolaCOQUFreePassRiceMerce(DBDataRead, objRiga.TipoRiga, objRiga.TipoOrdine, objProd, objDDTT, objCQParamProd)
                        If doCOQU = True Then
                            'verifico che non già  ci sia un controllo qualità fatto.
                            Dim CHIAVECONTROLLOQ As Integer = 0
                            ' Purchase rows look for, and create, checks of type RiceFornitore
                            ' rather than RiceTerzista, so a check opened by a conto lavoro row on
                            ' the same lot record is not reused.
                            Dim objCQL As FunzioniControlloQualita.ControlloQualitaLotti = objCtrlQ.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBData, DBDataTran, objGIACCaric.Chiave, FunzioniControlloQualita.TipoControllo.RiceFornitore)
                            If objCQL.Chiave > 0 AndAlso objCQL.Esito = "" AndAlso objCQL.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then
                                CHIAVECONTROLLOQ = objCQL.Chiave
                                If Not objCtrlQ.ModificaControlloQualitaLotti(DBData, DBDataTran, objCQL.Chiave, objCQL.NumeroControllo, objCQL.DataControllo, objCQL.Descrizione, objCQL.FaseControllo, objCQL.LivelloIspezione, objCQL.AQL, objCQL.QuantitaLotto + objRiga.Quantita, objCQL.QuantitaDaControllare, objCQL.QuantitaControllata, objCQL.QuantitaDifettosa, objCQL.PercDifetti, objCQL.Respinti, objCQL.Esito, objCQL.Osservazione, objCQL.NotaOsservazione, objCQL.Azione, objCQL.MagazzinoDestinazione, objCQL.StatoControllo, objCQL.Dipendente, objCQL.TipoControllo, objCQL.Nota) Then
                                    Throw New Exception("er_ModificaControlloQualitaLotti_" & objCQL.Chiave)
                                End If
                            Else
                                Dim nota As String = "Controllo ricezione merce prodotto: " & objGIACCaric.CodiceProdotto & " lotto n. " & objGIACCaric.LottoInterno
                                ' Same free-pass check as the conto lavoro path, differing only in
                                ' its RiceFornitore type.
                                CHIAVECONTROLLOQ = objCtrlQ.InserisciControlloQualitaLotti(DBData, DBDataTran, objGIACCaric.ChiaveTestataLotto, objGIACCaric.Chiave, objDDTT.DataMovimenti, nota, "", "", 0, objRiga.Quantita, 0, objMagaRP.Codice, FunzioniControlloQualita.TipoControllo.RiceFornitore, FunzioniControlloQualita.PianoIspezione.FreePass, "")
                                If CHIAVECONTROLLOQ <= 0 Then
                                    Throw New Exception("er_InserisciControlloQualitaLotti")
                                End If
                            End If
                            Dim myFlagList As New Specialized.StringCollection
                            myFlagList.Add("CHIAVE=" & CHIAVEMOVCARICOCO)
                            ' Links the check to the movement through the dt_maga_mov flag;
                            ' exactly one movement row must change.
                            If Not Utility.SetFlag(DBData, DBDataTran, "dt_maga_mov", CHIAVECONTROLLOQ, "CHIAVECONTROLLOQ", myFlagList) = 1 Then
                                Throw New Exception("er_CHIAVECONTROLLOQ_" & CHIAVECONTROLLOQ)
                            End If
                            ' The outcome date is the effective arrival date set on the in-memory
                            ' header before the loop.
                            If Not objCtrlQ.SettaEsitoControlloQualitaLotti(DBDataRead, DBData, DBDataTran, CHIAVECONTROLLOQ, 0, "", "A01", "", "", 0, 0, "", Login.ElementoCollegato, objDDTT.DataArrivoEffettivo) Then
                                Throw New Exception("er_SettaEsitoControlloQualitaLotti_" & CHIAVECONTROLLOQ)
                            End If
                        End If
                    Else
                        ' Direct purchase receipt: transfer-out from the arrival warehouse, then a
                        ' linked load into the load warehouse, both without lot keys.
                        Dim CHIAVEMOVSCARICOARRIVO As Integer = 0
                        Dim ubic As String = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaDest.Codice, objRiga.Prodotto, objMagaDest.UbicazioneDefaultRicezione)
                        CHIAVEMOVSCARICOARRIVO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                 objMagaDest.Codice, objRiga.Prodotto, _
                                                                                                 FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaScarico, _
                                                                                                 objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                 dataArrivoEff, TipoAnaMovi, objRiga.Fornitore, objDDTT.Chiave, objRiga.Chiave, _
                                                                                                 objDDTT.NumeroDDT, objDDTT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                 objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, objROA.NumeroOrdine, _
                                                                                                 objROA.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoFornitore, _
                                                                                                 0, 0, TipoFattura.Immediata, "", 0, objRiga.CodiceCommessa, 0, _
                                                                                                 0, objRiga.VoceDiCosto, 0, 0, 0, 0, "", "", ubic, 0)

                        If CHIAVEMOVSCARICOARRIVO <= 0 Then
                            Throw New Exception("er_kMovScaricoArrivo")
                        End If
                        ' Default behaviour AcquistoConOrdine unless the causale is
                        ' ResoContoVisione.
                        Dim comportacau As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdine
                        'qui cambio il comportamento causale se è compreso nei tipi reso 
                        If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                            'vado comunque verso il cliente e ho finito.
                            comportacau = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                        End If
                        Dim CHIAVEMOVCARICOMAG As Integer = 0
                        ubic = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaRP.Codice, objRiga.Prodotto, objMagaRP.UbicazioneDefaultRicezione)
                        ' Unlike the conto lavoro direct load, the location is passed untrimmed;
                        ' the movement still carries the purchase order references and the header
                        ' supplier.
                        CHIAVEMOVCARICOMAG = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                     objMagaRP, objRiga.Prodotto, comportacau, _
                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                     dataArrivoEff, TipoAnaMovi, objDDTT.Fornitore, objDDTT.Chiave, objRiga.Chiave, objRiga.NumeroDDT, _
                                                                     objRiga.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, objROA.NumeroOrdine, objROA.DataOrdine, TelnoVan.TelnoVan.TipoOrdine.AcquistoFornitore, _
                                                                     0, 0, TipoFattura.Immediata, "", 0, "", 0, CHIAVEMOVSCARICOARRIVO, objRiga.VoceDiCosto, _
                                                                     0, 0, 0, 0, "", "", ubic, 0)
                        If CHIAVEMOVCARICOMAG <= 0 Then
                            Throw New Exception("er_KMovCarico01")
                        End If
                    End If
                Else

                    'qui ho il magazzino su cui caricare
                    If arrMaga.ContainsKey(objDDTT.MagazzinoDestinazione) Then
                        ' Rows without a usable order fall through to here. The load warehouse is
                        ' the header's MagazzinoDestinazione, and the movements carry an empty
                        ' order number, a zero date and TipoOrdine.Nessuno.
                        objMagaRP = arrMaga.Item(objDDTT.MagazzinoDestinazione)
                    Else
                        objMagaRP = objMaga.RecuperaInformazioniMazzino(DBDataRead, objDDTT.MagazzinoDestinazione)
                        If If(objMagaRP.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaInformazioniMazzino_ " & objDDTT.MagazzinoDestinazione)
                        End If
                        arrMaga.Add(objDDTT.MagazzinoDestinazione, objMagaRP)
                    End If

                    'personalizzazione: mette in correlazione una causale di acquisto con il gruppo del magazzino per calcolare il magga dove caricare
                    If objFunzSupp.ContainsKey("GRUPPOXCACOLOMAGA") AndAlso If(objFunzSupp("GRUPPOXCACOLOMAGA"), "").Trim <> "" Then
                        ' The group remapping applies to order-less rows as well, starting from
                        ' the header's destination warehouse.
                        Dim magac As String = CalcoloMagazzinoDaGruppo(DBData, DBDataTran, objMagaRP.Codice, objFunzSupp("GRUPPOXCACOLOMAGA"), arrMaga)
                        If If(magac, "").Trim = "" Then
                            Throw New Exception("er_CalcoloMagazzinoDaGruppo_" & magac & "_" & objFunzSupp("GRUPPOXCACOLOMAGA"))
                        End If

                        If arrMaga.ContainsKey(magac) Then
                            objMagaRP = arrMaga.Item(magac)
                        Else
                            objMagaRP = objMaga.RecuperaInformazioniMazzino(DBDataRead, magac)
                            If If(objMagaRP.Codice, "").Trim = "" Then
                                Throw New Exception("er_RecuperaInformazioniMazzino_" & magac)
                            End If
                            arrMaga.Add(magac, objMagaRP)
                        End If
                    End If

                    ' Collaudo warehouse resolution from the header-derived load warehouse, with
                    ' the company fallback.
                    If If(objMagaRP.magazzinoCollaudo, "").Trim <> "" Then
                        MagazzinoCollaudo = objMagaRP.magazzinoCollaudo
                    ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                        MagazzinoCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
                    Else
                        Throw New Exception("er_MAGAZZINOCOLLAUDO")
                    End If

                    objMagaCO = objMaga.RecuperaInformazioniMazzino(DBDataRead, MagazzinoCollaudo)
                    If If(objMagaCO.Codice, "").Trim = "" Then
                        Throw New Exception("er_objMagaCO_" & MagazzinoCollaudo)
                    End If

                    ' Order-less rows are checked against the purchase receiving parameter, not
                    ' the conto lavoro one.
                    If objCQParamProd.ControlloQualita_RicezioneAcquisto <> FunzioniControlloQualita.PianoIspezione.NoControllo _
                        AndAlso (objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente _
                                  AndAlso objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore _
                                  AndAlso objCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt) Then
                        'devo vedere se il magazzino di destinazione prevede controllo qualità
                        'caso di scarico con carico su magaca e poi su collaudo
                        If Not objRiga.ChiaveLotto > 0 Then
                            Throw New Exception("er_ChiaveLotto_" & objRiga.Chiave)
                        End If
                        ' The row's lot stock is required to exist; its lot header drives both
                        ' find-or-create steps below.
                        objGIAC = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, objRiga.ChiaveLotto)
                        If objGIAC.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaGiacenzaLotto_" & objRiga.ChiaveLotto)
                        End If

                        ' Collaudo lot stock, created on first use for this lot header.
                        objGIACCaric = objCtrlQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, MagazzinoCollaudo)
                        If objGIACCaric.Chiave = 0 Then 'in questo caso devo inserire una nuova giacenza
                            Dim CHIAVEGIAC As Integer = objCtrlQ.InserisciGiacenzaLotto(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objGIAC.TipoLotto, objGIAC.LottoInterno, objGIAC.LottoEsterno, objGIAC.CodiceProdotto, MagazzinoCollaudo)
                            If CHIAVEGIAC <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                            End If
                            objGIACCaric = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, CHIAVEGIAC)
                        End If

                        ' Load warehouse lot stock, created on first use. Its key becomes the
                        ' row's CHIAVELOTTO after the loop body.
                        objGIACDesti = objCtrlQ.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objMagaRP.Codice)
                        If objGIACDesti.Chiave = 0 Then 'in questo caso devo inserire una nuova giacenza
                            Dim CHIAVEGIAC As Integer = objCtrlQ.InserisciGiacenzaLotto(DBData, DBDataTran, objGIAC.ChiaveTestataLotto, objGIAC.TipoLotto, objGIAC.LottoInterno, objGIAC.LottoEsterno, objGIAC.CodiceProdotto, objMagaRP.Codice)
                            If CHIAVEGIAC <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLottoCollaudo")
                            End If
                            objGIACDesti = objCtrlQ.RecuperaGiacenzaLotto(DBData, DBDataTran, CHIAVEGIAC)
                        End If

                        Dim CHIAVEMOVSCARICOARRIVO As Integer = 0
                        Dim CHIAVEMOVCARICOCO As Integer = 0
                        ' The decision is the same as in the other branches: move the goods to
                        ' collaudo when arrival differs, otherwise reuse the arrival movement.
                        If objMagaDest.Codice <> objMagaCO.Codice Then
                            Dim ubic As String = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaDest.Codice, objRiga.Prodotto, objMagaDest.UbicazioneDefaultRicezione)
                            ' Order fields are blank or zero here because the row has no order to
                            ' reference.
                            CHIAVEMOVSCARICOARRIVO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                     objMagaDest.Codice, objRiga.Prodotto, _
                                                                                                     FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaScarico, _
                                                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                     dataArrivoEff, TipoAnaMovi, objRiga.Fornitore, objDDTT.Chiave, objRiga.Chiave, _
                                                                                                     objDDTT.NumeroDDT, objDDTT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, "", _
                                                                                                     0, TipoOrdine.Nessuno, _
                                                                                                     0, 0, TipoFattura.Immediata, "", 0, _
                                                                                                     objRiga.CodiceCommessa, 0, 0, objRiga.VoceDiCosto, 0, objGIAC.Chiave, objGIAC.ChiaveTestataLotto, 0, "", "", ubic, 0)

                            If CHIAVEMOVSCARICOARRIVO <= 0 Then
                                Throw New Exception("er_kMovScaricoArrivo")
                            End If
                            ' Even without an order, the collaudo load defaults to
                            ' AcquistoConOrdine unless the causale is ResoContoVisione.
                            Dim comportacau As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdine
                            'qui cambio il comportamento causale se è compreso nei tipi reso 
                            If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                                'vado comunque verso il cliente e ho finito.
                                comportacau = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                            End If
                            ubic = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaCO.Codice, objRiga.Prodotto, objMagaCO.UbicazioneDefaultRicezione)
                            ' The collaudo load is linked to the transfer-out through
                            ' CHIAVEMOVSCARICOARRIVO and booked on the collaudo lot record.
                            CHIAVEMOVCARICOCO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                     objMagaCO, objRiga.Prodotto, comportacau, _
                                                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                     dataArrivoEff, TipoAnaMovi, objDDTT.Fornitore, _
                                                                                                     objDDTT.Chiave, objRiga.Chiave, objRiga.NumeroDDT, objRiga.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, "", _
                                                                                                     0, TipoOrdine.Nessuno, 0, 0, TipoFattura.Immediata, "", 0, "", 0, _
                                                                                                     CHIAVEMOVSCARICOARRIVO, objRiga.VoceDiCosto, 0, objGIACCaric.Chiave, objGIACCaric.ChiaveTestataLotto, 0, "", "", ubic, 0)

                            If CHIAVEMOVCARICOCO <= 0 Then
                                Throw New Exception("er_KMovCaricoCO")
                            End If
                        Else
                            ' A row behaviour wins; otherwise the causale type decides, with
                            ' RicezioneMerceFornitore as the ordinary fallback for order-less
                            ' rows.
                            Dim objCausMovi As New FunzioniMagazzino.CausaliMovimentoMagazzino
                            If objRiga.ComportamentoCausale <> FunzioniMagazzino.ComportamentoCausale.NonImpostato Then
                                objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, objRiga.ComportamentoCausale)
                            Else
                                'ricalcolo e setto a seconda del tipo causale.
                                If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneDaCliente Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceCliente)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneMerceGratuita Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceGratuita)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoCliente OrElse objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                                    'qui dovrò andare al reso contoVisione
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente)
                                ElseIf objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore OrElse objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt Then
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneResoFornitore)
                                Else
                                    objCausMovi = objMaga.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.RicezioneMerceFornitore)
                                End If
                            End If
                            If If(objCausMovi.Codice, "").Trim = "" Then
                                Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & objCausale.Codice)
                            End If
                            ' The existing movement into the arrival warehouse becomes the target
                            ' of the check link.
                            Dim objmovidel As FunzioniMagazzino.MovimentoMagazzino = objMaga.RecuperaMovimentoControlloQualita(DBData, DBDataTran, objRiga, objMagaDest.Codice, objCausMovi.Codice)
                            If objmovidel.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaMovimentoControlloQualita_" & objRiga.Chiave)
                            End If
                            CHIAVEMOVCARICOCO = objmovidel.Chiave
                        End If

                        ' Free-pass control again depends on CalcolaCOQUFreePassRiceMerce, which
                        ' receives the row's order type as well as the product and header.
                        Dim doCOQU As Boolean = CalcolaCOQUFreePassRiceMerce(DBDataRead, objRiga.TipoRiga, objRiga.TipoOrdine, objProd, objDDTT, objCQParamProd)
                        If doCOQU = True Then
                            'verifico che non già  ci sia un controllo qualità fatto.
                            Dim CHIAVECONTROLLOQ As Integer = 0
                            ' Reuse rule: an open FreePass RiceFornitore check on the collaudo lot
                            ' record absorbs this row's quantity.
                            Dim objCQL As FunzioniControlloQualita.ControlloQualitaLotti = objCtrlQ.RecuperaControlloQualitaLottiDaChiaveLottoGiacenze(DBData, DBDataTran, objGIACCaric.Chiave, FunzioniControlloQualita.TipoControllo.RiceFornitore)
                            If objCQL.Chiave > 0 AndAlso objCQL.Esito = "" AndAlso objCQL.pianoIspezione = FunzioniControlloQualita.PianoIspezione.FreePass Then
                                CHIAVECONTROLLOQ = objCQL.Chiave
                                If Not objCtrlQ.ModificaControlloQualitaLotti(DBData, DBDataTran, objCQL.Chiave, objCQL.NumeroControllo, objCQL.DataControllo, objCQL.Descrizione, objCQL.FaseControllo, objCQL.LivelloIspezione, objCQL.AQL, objCQL.QuantitaLotto + objRiga.Quantita, objCQL.QuantitaDaControllare, objCQL.QuantitaControllata, objCQL.QuantitaDifettosa, objCQL.PercDifetti, objCQL.Respinti, objCQL.Esito, objCQL.Osservazione, objCQL.NotaOsservazione, objCQL.Azione, objCQL.MagazzinoDestinazione, objCQL.StatoControllo, objCQL.Dipendente, objCQL.TipoControllo, objCQL.Nota) Then
                                    Throw New Exception("er_ModificaControlloQualitaLotti_" & objCQL.Chiave)
                                End If
                            Else
                                Dim nota As String = "Controllo ricezione merce prodotto: " & objGIACCaric.CodiceProdotto & " lotto n. " & objGIACCaric.LottoInterno
                                ' Otherwise a new FreePass RiceFornitore check is created for the
                                ' row quantity, with the load warehouse as destination.
                                CHIAVECONTROLLOQ = objCtrlQ.InserisciControlloQualitaLotti(DBData, DBDataTran, objGIACCaric.ChiaveTestataLotto, objGIACCaric.Chiave, objDDTT.DataMovimenti, nota, "", "", 0, objRiga.Quantita, 0, objMagaRP.Codice, FunzioniControlloQualita.TipoControllo.RiceFornitore, FunzioniControlloQualita.PianoIspezione.FreePass, "")
                                If CHIAVECONTROLLOQ <= 0 Then
                                    Throw New Exception("er_InserisciControlloQualitaLotti")
                                End If
                            End If
                            Dim myFlagList As New Specialized.StringCollection
                            myFlagList.Add("CHIAVE=" & CHIAVEMOVCARICOCO)
                            ' The check key is written on the linked movement; a result other than
                            ' 1 aborts the confirmation.
                            If Not Utility.SetFlag(DBData, DBDataTran, "dt_maga_mov", CHIAVECONTROLLOQ, "CHIAVECONTROLLOQ", myFlagList) = 1 Then
                                Throw New Exception("er_CHIAVECONTROLLOQ_" & CHIAVECONTROLLOQ)
                            End If
                            ' Outcome A01 is recorded immediately, dated with the effective
                            ' arrival date.
                            If Not objCtrlQ.SettaEsitoControlloQualitaLotti(DBDataRead, DBData, DBDataTran, CHIAVECONTROLLOQ, 0, "", "A01", "", "", 0, 0, "", Login.ElementoCollegato, objDDTT.DataArrivoEffettivo) Then
                                Throw New Exception("er_SettaEsitoControlloQualitaLotti_" & CHIAVECONTROLLOQ)
                            End If
                        End If
                    Else
                        ' Direct order-less receipt: transfer-out from the arrival warehouse and a
                        ' linked load into the load warehouse, both without lots or order
                        ' references.
                        Dim CHIAVEMOVSCARICOARRIVO As Integer = 0
                        Dim ubic As String = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaDest.Codice, objRiga.Prodotto, objMagaDest.UbicazioneDefaultRicezione)
                        CHIAVEMOVSCARICOARRIVO = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                                                 objMagaDest.Codice, objRiga.Prodotto, _
                                                                                                 FunzioniMagazzino.ComportamentoCausale.TrasferimentoMagaScarico, _
                                                                                                 objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                                                 dataArrivoEff, TipoAnaMovi, objRiga.Fornitore, objDDTT.Chiave, objRiga.Chiave, _
                                                                                                 objDDTT.NumeroDDT, objDDTT.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                                                 objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, "", _
                                                                                                 0, TipoOrdine.Nessuno, _
                                                                                                 0, 0, TipoFattura.Immediata, "", 0, objRiga.CodiceCommessa, 0, _
                                                                                                 0, objRiga.VoceDiCosto, 0, 0, 0, 0, "", "", ubic, 0)

                        If CHIAVEMOVSCARICOARRIVO <= 0 Then
                            Throw New Exception("er_kMovScaricoArrivo")
                        End If
                        ' Behaviour for the direct load, using the same rule as every other
                        ' branch.
                        Dim comportacau As FunzioniMagazzino.ComportamentoCausale = FunzioniMagazzino.ComportamentoCausale.AcquistoConOrdine
                        'qui cambio il comportamento causale se è compreso nei tipi reso 
                        If objCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione Then
                            'vado comunque verso il cliente e ho finito.
                            comportacau = FunzioniMagazzino.ComportamentoCausale.RicezioneResoCliente
                        End If
                        Dim CHIAVEMOVCARICOMAG As Integer = 0
                        ubic = objMaga.CalcoloUbiRicezioneDefault(DBDataRead, objMagaRP.Codice, objRiga.Prodotto, objMagaRP.UbicazioneDefaultRicezione)
                        ' A positive key is required here as well; with zero lot keys,
                        ' objGIACDesti stays empty and the row keeps its original lot.
                        CHIAVEMOVCARICOMAG = objMaga.InserisciMovimentoMagazzinoConComportamentoCausale(DBDataRead, DBData, DBDataTran,
                                                                     objMagaRP, objRiga.Prodotto, comportacau, _
                                                                     objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                     dataArrivoEff, TipoAnaMovi, objDDTT.Fornitore, objDDTT.Chiave, objRiga.Chiave, objRiga.NumeroDDT, _
                                                                     objRiga.DataDDT, TelnoVan.TelnoVan.TipoDDT.DDTFornitore, _
                                                                     objRiga.ChiaveOrdine, objRiga.ChiaveRigaOrdine, "", _
                                                                     0, TipoOrdine.Nessuno, 0, 0, TipoFattura.Immediata, "", 0, _
                                                                     "", 0, CHIAVEMOVSCARICOARRIVO, objRiga.VoceDiCosto, _
                                                                     0, 0, 0, 0, "", "", ubic, 0)
                        If CHIAVEMOVCARICOMAG <= 0 Then
                            Throw New Exception("er_KMovCarico01")
                        End If
                    End If
                End If
                'qui devo lasciare nel prodotto informazione del magazzino dove l'ho caricato e il lotto dove è stato caricato, l'informazione che avevo nella riga ddt era del fornitore
                Dim sSQL As String = "UPDATE dt_ddtfor_rows"
                ' The row update runs for every processed row, whichever branch it took, and only
                ' after all of that row's movements and checks have succeeded.
                sSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
                sSQL &= " PWUTENTE=?,"
                sSQL &= " PWPROGRAMMA=?,"
                ' The row now records the load warehouse instead of the arrival warehouse, so on a
                ' later run a row loaded elsewhere no longer passes the arrival-warehouse filter
                ' at the top of the loop. The code is passed through ValidateString before being
                ' spliced into the text; the integer keys are concatenated directly.
                sSQL &= " MAGAZZINODESTINAZIONE='" & Utility.ValidateString(objMagaRP.Codice, TelnoVan.TelnoVan.MatchType.uguale) & "',"
                ' CHIAVELOTTO is the load-warehouse lot record that the QC path finds or creates.
                ' On the direct path the row keeps its own lot key.
                sSQL &= " CHIAVELOTTO=" & If(objGIACDesti.Chiave > 0, objGIACDesti.Chiave, objRiga.ChiaveLotto)
                sSQL &= " WHERE CHIAVE=" & objRiga.Chiave
                Dim myCmd As New OdbcCommand(sSQL, DBData, DBDataTran)
                ' ODBC binds the ? markers by position, so the order of these AddWithValue calls
                ' must match PWUTENTE then PWPROGRAMMA in the text. The names given are not used
                ' for matching, and appending an empty string turns a Nothing value into an empty
                ' string.
                myCmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                myCmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                ' Exactly one delivery row must change; zero means the row key no longer matches a
                ' dt_ddtfor_rows record.
                If myCmd.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_dt_ddtfor_rows_" & objRiga.Chiave)
                End If
                ' Triangulation acts only for SenzaOrdine, and it runs per processed row after the
                ' row update, so rows that were skipped earlier are never triangulated.
                If Triangolazione = FunzioniDDTFornitore.Triangolazione.SenzaOrdine Then
                    ' The header triangulation data is rewritten once for each processed row with
                    ' the same key and values.
                    If Not AggiornaInformazioniTrangolazione(DBData, DBDataTran, objDDTT.Chiave, Triangolazione, FornitoreTriangolazione) Then
                        Throw New Exception("er_AggiornaInformazioniTrangolazione_" & objDDTT.Chiave)
                    End If

                    ' Receives the row data, the load warehouse and objGIACDesti. On the direct
                    ' path objGIACDesti is the empty instance created at the top of the row.
                    If Not TriangolazioneMerceFor(DBDataRead, DBData, DBDataTran, objDDTT, objRiga.Chiave, objRiga.TipoRiga, objRiga.Prodotto, objRiga.UnitaMisura, objRiga.Quantita, objRiga.PrezzoInValutaAzienda, _
                                                                              objRiga.VoceDiCosto, objGIACDesti, objMagaRP, FornitoreTriangolazione, AllaConfermaArrivo) Then
                        Throw New Exception("er_TriangolazioneMerceFor_" & objRiga.Chiave)
                    End If
                End If
            Next
            ' True is reached only after every row has either been skipped or fully processed.
            Return True
        Catch ex As Exception
            ' Logs the exception under the current user. The er_ message names the failing step
            ' and usually the key involved, which is the only detail the caller gets besides
            ' False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
End Class
