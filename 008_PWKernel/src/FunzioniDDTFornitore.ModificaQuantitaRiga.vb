' Changes the quantity of one supplier delivery-note row and carries the change through every
' record linked to it, doing all writes on the caller's connection and transaction. The row, its
' header, the destination warehouse and the purchase causal are read first, then the row quantity
' is written and the row's stock movements are rewritten to the new value. For subcontracting
' orders the bill-of-material component movements and commission detail quantities follow. Request
' progress is then taken back by the old quantity and re-applied with the new one, before order,
' header, return-residue and complaint-return records are refreshed. A second connection, DBCurr,
' serves master-data reads only, and any failure is logged and turned into a False result without
' rolling anything back here.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniDDTFornitore

#Region "Modifica riga DDT Fornitore (da reso commessa)"
    ''' <summary>
    ''' Quantita is the new absolute quantity of the row, not a difference. The old quantity comes
    ''' from the row as read before it is written, so deltas such as new 10 minus old 8 equal 2.
    ''' Returns True only when every step succeeds, and False after logging otherwise.
    ''' </summary>
    Public Function ModificaQuantitaRigaDDTFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Quantita As Decimal, ByVal AggiornaTestataDDT As Boolean) As Boolean
        ' Separate connection, outside DBdataTran, used for warehouse, causal, product and
        ' quality-parameter reads. The Finally block closes it on every exit path.
        Dim DBCurr As New OdbcConnection
        Try
            DBCurr.ConnectionString = Login.DBAziendaString
            DBCurr.Open()

            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
            Dim objFunzioniReclami As New FunzioniReclami(Login, Nothing)

            ' The row is read before ModificaQuantitaRigaDDTFornitore_Dati runs, so
            ' objRigaDDT.Quantita keeps the old quantity for the rest of the method. The deltas in
            ' sections 2, 3 and 5 depend on that order.
            Dim objRigaDDT As FunzioniDDTFornitore.RigaDDT = Me.RecuperaRigaDDTFornitore(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ' A key of zero or less is treated as "not found". Each Throw in this method ends in
            ' the Catch block, which returns False.
            If objRigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")

            Dim objTestataDDT As FunzioniDDTFornitore.TestataDDTFornitore = Me.RecuperaTestataDDTFornitore(DBdata, DBdataTran, objRigaDDT.ChiaveDDT)
            If objTestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTFornitore_" & objRigaDDT.ChiaveDDT)

            'recupero informazioni magazzino
            Dim objMagazzinoDestinazioneDDT As FunzioniMagazzino.Magazzino = objFunzioniMagazzino.RecuperaInformazioniMazzino(DBCurr, objRigaDDT.MagazzinoDestinazione)
            ' Concatenating with "" turns a Nothing code into an empty string before Trim, so a
            ' missing warehouse fails here instead of raising a null reference.
            If (objMagazzinoDestinazioneDDT.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaInformazioniMazzino_" & objRigaDDT.MagazzinoDestinazione)

            'recupero informazioni causale
            Dim objCausaleAcquisto As FunzioniAnagrafiche.CausaleAcquisto = objFunzioniAnagrafiche.RecuperaCausaleAcquisto(DBCurr, objRigaDDT.Causale)
            If objCausaleAcquisto.Codice = "" Then Throw New Exception("ER_RecuperaCausaleAcquisto_" & objRigaDDT.Causale)

            'Aggiornamento modifica tabella
            If Me.ModificaQuantitaRigaDDTFornitore_Dati(DBdata, DBdataTran, objRigaDDT.TipoRiga, ChiaveRiga, Quantita) = False Then Throw New Exception("er_ModificaQuantitaRigaDDTFornitore_Dati")

            '*** DDT Fornitore = Documento di carico/scarico a magazzino
            '1) Si agisce sui movimenti di magazzino 

            Dim CodiceMagazzinoCollaudo As String = ""

            ' The inspection warehouse comes from the destination warehouse record first and
            ' otherwise from the company parameter MAGAZZINOCOLLAUDO. If neither is set, the
            ' method fails. By then the row quantity has already been written in the transaction,
            ' so the caller must roll back.
            If (objMagazzinoDestinazioneDDT.MagazzinoCollaudo & "").Trim <> "" Then
                CodiceMagazzinoCollaudo = objMagazzinoDestinazioneDDT.MagazzinoCollaudo
            ElseIf Login.ParametriAziendali.ContainsKey("MAGAZZINOCOLLAUDO") AndAlso (Login.ParametriAziendali("MAGAZZINOCOLLAUDO") & "").trim <> "" Then
                ' Reached only when the destination warehouse has no inspection warehouse of its
                ' own and the parameter exists with a non-blank value.
                CodiceMagazzinoCollaudo = Login.ParametriAziendali("MAGAZZINOCOLLAUDO")
            Else
                Throw New Exception("er_MAGAZZINOCOLLAUDO")
            End If

            ' Warehouses whose movements for this row are set to the new quantity. Adding a code
            ' that is already present leaves the set unchanged, so the destination, inspection and
            ' header warehouses may coincide without duplicate writes.
            Dim hsMagAcc As New HashSet(Of String)
            hsMagAcc.Add(objRigaDDT.MagazzinoDestinazione)
            hsMagAcc.Add(CodiceMagazzinoCollaudo) 'Se RR LA QUANTITA' DI RITORNO SARA' ACCREDITATA AL COLLAUDO IN QUANTO SI NEGA
            ' The goods-arrival and acceptance warehouses from the header widen the set, so
            ' movements on them are rewritten as well.
            hsMagAcc.Add(objTestataDDT.magaArrivoMerce)
            hsMagAcc.Add(objTestataDDT.MagaAccettazione)

            'Dizionario chiave-movimento grazie al quale recuperero le chiavi dei movmenti di C/S
            Dim dictChiaveRigaCommessaMovMag As New Hashtable

            'Carico movimenti da analizzare
            Dim arMovimentiMagazzino As ArrayList = objFunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveRigaDDT(DBdata, DBdataTran, objRigaDDT.ChiaveDDT, TelnoVan.TelnoVan.TipoDDT.DDT_Acquisto, objRigaDDT.Chiave)

            ' Walks every stock movement tied to this row of this purchase-type delivery note. The
            ' same list is reused in section 2 for component movements on the origin warehouse.
            For Each objMovimento As FunzioniMagazzino.MovimentoMagazzino In arMovimentiMagazzino
                ' A movement qualifies if its warehouse is in the set. For the two return causals
                ' RicezioneResoFornitore and ResoContoVisione, a movement on the row's origin
                ' warehouse also qualifies. Movements on any other warehouse are left untouched.
                If hsMagAcc.Contains(objMovimento.Magazzino) OrElse ((objCausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore OrElse objCausaleAcquisto.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ResoContoVisione) AndAlso objMovimento.Magazzino = objRigaDDT.MagazzinoOrigine) Then
                    ' Overwrites the movement quantity with Quantita while passing back its price,
                    ' date, element, lot and warehouse unchanged. Only the quantity effectively
                    ' changes.
                    If objFunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, objMovimento.Chiave, Quantita, objMovimento.Prezzo, objMovimento.Data, objMovimento.CodiceElemento, objMovimento.ChiaveLotto, False, objMovimento.Magazzino) = False Then Throw New Exception("er_ModificaMovimentoMagazzino")

                    ' Movements sharing this movement's link key and product are rewritten to the
                    ' same quantity. Skipping the movement itself avoids writing it twice.
                    If objMovimento.ChiaveCollegamentoMovimenti > 0 Then
                        Dim arMovimentiMagazzinoColl As ArrayList = objFunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimentiEProdotto(DBdata, DBdataTran, objMovimento.ChiaveCollegamentoMovimenti, objMovimento.Prodotto)
                        For Each objMovColl As FunzioniMagazzino.MovimentoMagazzino In arMovimentiMagazzinoColl
                            If objMovColl.Chiave <> objMovimento.Chiave Then
                                'Gli unici movimenti collegati sono quelli in Ingresso a collaudo quindi non posso ottenere movimenti identici
                                If objFunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, objMovColl.Chiave, Quantita, objMovColl.Prezzo, objMovColl.Data, objMovColl.CodiceElemento, objMovColl.ChiaveLotto, False, objMovColl.Magazzino) = False Then Throw New Exception("er_objMovColl_" & objMovColl.Chiave)
                            End If
                        Next
                    End If

                    'Analizzo se fa riferimento ad una Commessa
                    For Each objMovimentoOrig As FunzioniMagazzino.MovimentoMagazzino In objFunzioniMagazzino.RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBdata, DBdataTran, objMovimento.Chiave)
                        ' Collects, per commission detail row, the movement that has this movement
                        ' as origin, for use in the increment pass of section 3. Hashtable.Add
                        ' throws on a repeated key, so two such movements for the same detail row
                        ' make the method return False.
                        If (objMovimentoOrig.CodiceCommessa & "").Trim <> "" AndAlso objMovimentoOrig.ChiaveDettaglioRigaCommessa > 0 Then dictChiaveRigaCommessaMovMag.Add(objMovimentoOrig.ChiaveDettaglioRigaCommessa, objMovimentoOrig)
                    Next
                End If
            Next

            '==2 AGGIORNAMENTO CONTO LAVORO E COMMESSA==
            If objRigaDDT.ChiaveRigaOrdine > 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                ' Helpers created only when the row comes from a subcontracting order. Section 4
                ' creates its own subcontracting helper again.
                Dim objFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                Dim objFunzioniProdotti As New FunzioniProdotti(Login)
                Dim objFunzioniCommessa As New FunzioniCommessa(Login)


                ' The order row is needed for its type and for its Quantita, which divides the
                ' component requirement further down.
                Dim ObjRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = objFunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, objRigaDDT.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If ObjRigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & objRigaDDT.ChiaveRigaOrdine)

                'ciclo di aggiornamento distinta ed eventuale commessa
                Dim ElencoDistinte As ArrayList = objFunzioniOrdiniContoLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, objRigaDDT.ChiaveRigaOrdine, "")
                ' Each component of the subcontracting order row is handled on its own: its
                ' movement on the origin warehouse, then its commission detail.
                For Each objDistinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In ElencoDistinte
                    ' The product record supplies the units of measure and conversion ratio used
                    ' to scale component movements.
                    Dim Prodotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBCurr, objDistinta.Prodotto, False, False)
                    If (Prodotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & objDistinta.Prodotto)

                    'movimento di magazzino sulla linea
                    If objDistinta.Recupero = True Then
                        '==Se la distinta ha il recupero effettuo sui movimenti di magazzino=='
                        'In questo caso lo scarico eseguito, ovvero il movimento a cliente, viene eliminato a reso avvenuto
                        'di conseguenza vi sara' un movimento di magazzino Sulla Linea

                        For Each objMovimento As FunzioniMagazzino.MovimentoMagazzino In arMovimentiMagazzino
                            ' Only movements on the origin warehouse for this component's product
                            ' are resized. Other movements in the list were handled in the first
                            ' loop or are ignored.
                            If objMovimento.Magazzino = objRigaDDT.MagazzinoOrigine AndAlso objMovimento.Prodotto = objDistinta.Prodotto Then
                                ' Component quantity equals the coefficient times the new row
                                ' quantity. For example, a coefficient of 2.5 with Quantita 4
                                ' gives 10. With differing technical and base units and a ratio of
                                ' 0.5, that becomes 5.
                                Dim QtaAggStorico As Decimal = objDistinta.Coefficiente * Quantita
                                If Prodotto.UnitaMisuraTecnica <> Prodotto.UnitaMisura Then
                                    QtaAggStorico = QtaAggStorico * Prodotto.RapportoUnitaMisura
                                End If
                                ' Math.Round on a Decimal with two digits uses banker's rounding
                                ' by default, so 1.005 becomes 1.00 and 1.015 becomes 1.02.
                                QtaAggStorico = Math.Round(QtaAggStorico, 2)
                                If objFunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, objMovimento.Chiave, QtaAggStorico, objMovimento.Prezzo, objMovimento.Data, objMovimento.CodiceElemento, objMovimento.ChiaveLotto, False, objMovimento.Magazzino) = False Then Throw New Exception("er_ModificaMovimentoMagazzino")
                            End If
                        Next
                    Else
                        'Se il prodotto non è tracciato si procede con il movimento riga rientrato
                        Dim objParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = objFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBCurr, objDistinta.Prodotto)
                        ' Without recovery, only untraced components get their origin-warehouse
                        ' movement resized, with the same scaling as above. Traced components keep
                        ' their movements as they were.
                        If objParametriControlloQualita.Tracciabilita = False Then
                            For Each objMovimento As FunzioniMagazzino.MovimentoMagazzino In arMovimentiMagazzino
                                If objMovimento.Magazzino = objRigaDDT.MagazzinoOrigine AndAlso objMovimento.Prodotto = objDistinta.Prodotto Then
                                    Dim QtaAggStorico As Decimal = objDistinta.Coefficiente * Quantita
                                    If Prodotto.UnitaMisuraTecnica <> Prodotto.UnitaMisura Then
                                        QtaAggStorico = QtaAggStorico * Prodotto.RapportoUnitaMisura
                                    End If
                                    QtaAggStorico = Math.Round(QtaAggStorico, 2)
                                    If objFunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, objMovimento.Chiave, QtaAggStorico, objMovimento.Prezzo, objMovimento.Data, objMovimento.CodiceElemento, objMovimento.ChiaveLotto, False, objMovimento.Magazzino) = False Then Throw New Exception("er_ModificaMovimentoMagazzino")
                                End If
                            Next
                        End If
                    End If

                    'Aggiorno la commessa solo qualora l'ordine non sia di manutenzione e la distinta sia legata ad un dettaglio riga commessa
                    If ObjRigaOrdineContoLavoro.TipoOrdine <> FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Manutenzione AndAlso objDistinta.ChiaveDettaglioRigaCommessa > 0 Then
                        ' Per-piece usage equals the component requirement divided by the order
                        ' row quantity, for example 50 / 10 = 5. An order row quantity of zero
                        ' raises a division error, which ends in a False result.
                        Dim QuantitaUtilizzataPerPezzo As Decimal = objDistinta.QuantitaNecessaria / ObjRigaOrdineContoLavoro.Quantita
                        'Se aumenta la quantita dal reso il magazzino prodotto uscira' aumentato di conseguenza
                        If objRigaDDT.Quantita < Quantita Then
                            'In allestimento total'
                            If objFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objDistinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InAllestimento, (-QuantitaUtilizzataPerPezzo * (Quantita - objRigaDDT.Quantita))) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & objDistinta.ChiaveDettaglioRigaCommessa)
                            'In Utilizzazione
                            If objFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objDistinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.Utilizzata, (QuantitaUtilizzataPerPezzo * (Quantita - objRigaDDT.Quantita))) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & objDistinta.ChiaveDettaglioRigaCommessa)
                        ElseIf objRigaDDT.Quantita > Quantita Then
                            ' Same formulas as the increase branch; a negative delta simply flips
                            ' the signs. Going from 10 to 8 with 5 per piece gives +10 to
                            ' InAllestimento and -10 to Utilizzata, while going from 8 to 10 gives
                            ' -10 and +10. Equal quantities update nothing.
                            If objFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objDistinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.InAllestimento, (-QuantitaUtilizzataPerPezzo * (Quantita - objRigaDDT.Quantita))) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & objDistinta.ChiaveDettaglioRigaCommessa)
                            If objFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objDistinta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.Utilizzata, (QuantitaUtilizzataPerPezzo * (Quantita - objRigaDDT.Quantita))) = False Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & objDistinta.ChiaveDettaglioRigaCommessa)
                        End If
                    End If
                Next
            End If

            '==3 Aggiornamento avanzamento bollatura sulla richiesta==
            If objRigaDDT.ChiaveRigaOrdine > 0 Then

                ' The old quantity is spread across the linked requests and taken back from their
                ' progress. The new quantity is then spread again, so each request ends up
                ' reflecting the new value.
                Dim objFunzioniCommessa2 As New FunzioniCommessa(Login)
                ' Starts the decrement pass with the old row quantity, converted to Double. Every
                ' request in this pass is capped by what is still left to distribute.
                Dim QtaResa As Double = objRigaDDT.Quantita    'Se negativo va verso il fornitore
                'Verifico se il DDT ha origine da Ordine di Acquisto (se si la quantità va prelevata dagli incartamenti)
                Dim objFunzioniRichieste As New FunzioniRichieste(Login)
                ' Legame records tie the order row to the requests it serves. Competenza on each
                ' record limits how much of the row belongs to that request.
                Dim arRichiestaOrdineLegame As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, objRigaDDT.ChiaveRigaOrdine, objRigaDDT.ChiaveOrdine, objRigaDDT.TipoOrdine)
                For Each objRichLegRigOrd As FunzioniRichieste.RichiestaRigaOrdineLegame In arRichiestaOrdineLegame
                    If QtaResa <= 0 Then Exit For 'Non ho bisogno di avanzare oltre. Tutta la richiesta sulla richiesta e' stata assorbita
                    Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, objRichLegRigOrd.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If objRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
                    '==><DECREMENTO>==
                    If objRichiesta.TipoRichiesta = TelnoVan.TelnoVan.TipoRichiesta.PerProduzione AndAlso objRichiesta.ChiaveDettaglioRigaCommessa > 0 Then
                        ' The amount taken back is the smaller of the request's received quantity
                        ' and this link's Competenza, then capped by what remains. For example,
                        ' received 6, Competenza 4 and remaining 5 give 4, leaving 1. A next
                        ' request with received 3 is then capped to 1.
                        Dim QtaAvanzDecr As Double = 0
                        If objRichiesta.QuantitaRicevuta > objRichLegRigOrd.Competenza Then
                            QtaAvanzDecr = objRichLegRigOrd.Competenza
                        Else
                            QtaAvanzDecr = objRichiesta.QuantitaRicevuta
                        End If
                        '====Verifica qta fornita============
                        If QtaResa < QtaAvanzDecr Then QtaAvanzDecr = QtaResa
                        '=======================
                        If QtaAvanzDecr > 0 Then
                            ' Passing the amount negated lowers the request's progress by it.
                            If objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, -QtaAvanzDecr, objRichiesta.DataArrivoEffettivo, objRigaDDT.TipoOrdine, False, -1D, False, False, False) = False Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                        End If
                        ' Only production requests tied to a commission detail row, and sales
                        ' requests, consume the remaining amount. Other request types are skipped
                        ' without reducing it.
                        QtaResa -= QtaAvanzDecr
                    ElseIf objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
                        ' Sales requests follow the same min(received, Competenza, remaining)
                        ' rule, without needing a commission detail row.
                        Dim QtaAvanzDecr As Double = 0
                        If objRichiesta.QuantitaRicevuta > objRichLegRigOrd.Competenza Then
                            QtaAvanzDecr = objRichLegRigOrd.Competenza
                        Else
                            QtaAvanzDecr = objRichiesta.QuantitaRicevuta
                        End If
                        '====Verifica qta fornita============
                        If QtaResa < QtaAvanzDecr Then QtaAvanzDecr = QtaResa
                        '=======================
                        If QtaAvanzDecr > 0 Then
                            'in Compenso
                            If objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, -QtaAvanzDecr, objRichiesta.DataArrivoEffettivo, objRigaDDT.TipoOrdine, False, -1D, False, False, False) = False Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                        End If
                        QtaResa -= QtaAvanzDecr
                    End If
                Next

                '==><INCREMENTO>==
                QtaResa = Quantita
                ' Increment pass with the new quantity over the same links. Each request is read
                ' again, so it works from whatever the decrement pass stored.
                For Each objRichLegRigOrd As FunzioniRichieste.RichiestaRigaOrdineLegame In arRichiestaOrdineLegame
                    If QtaResa <= 0 Then Exit For 'Non ho bisogno di avanzare oltre. Tutta la richiesta sulla richiesta e' stata assorbita
                    Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, objRichLegRigOrd.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If objRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
                    If objRichiesta.TipoRichiesta = TelnoVan.TelnoVan.TipoRichiesta.PerProduzione AndAlso objRichiesta.ChiaveDettaglioRigaCommessa > 0 Then
                        ' The amount to add is the part of the request still open, capped by
                        ' Competenza and by what remains. For example, request 10 with 7 received
                        ' leaves 3 open; with Competenza 5 and 2 remaining, 2 is added.
                        Dim QtaAvanzDecr As Double = objRichiesta.Quantita - objRichiesta.QuantitaRicevuta
                        If QtaAvanzDecr > objRichLegRigOrd.Competenza Then QtaAvanzDecr = objRichLegRigOrd.Competenza
                        If QtaResa < QtaAvanzDecr Then QtaAvanzDecr = QtaResa
                        If QtaAvanzDecr > 0 Then
                            If objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, QtaAvanzDecr, objRichiesta.DataArrivoEffettivo, objRigaDDT.TipoOrdine, False, -1D, False, False, False) = False Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                            ' After progress changes, the descriptive fields of the request's
                            ' commission detail row are refreshed from this order row.
                            If objFunzioniCommessa2.AggiornaCampiDescrittiviDettaglioRigaCommessa(DBdata, DBdataTran, False, objRichiesta.ChiaveDettaglioRigaCommessa, objRigaDDT.ChiaveRigaOrdine, objRigaDDT.ChiaveOrdine, objRigaDDT.TipoOrdine) = False Then Throw New Exception("er_AggiornaCampiDescrittiviDettaglioRigaCommessa")

                            '#Se l'elemento trattato e' una macchina (o -semi) la quantita resa e' in Kg e non in Pz -> ricavo il movimento di magazzino collegato al dettaglio riga commessa 
                            If dictChiaveRigaCommessaMovMag.ContainsKey(objRichiesta.ChiaveDettaglioRigaCommessa) Then
                                ' The origin movement recorded in the first loop for this
                                ' commission detail row is set to the amount just added to the
                                ' request.
                                Dim objMovimento As FunzioniMagazzino.MovimentoMagazzino = dictChiaveRigaCommessaMovMag(objRichiesta.ChiaveDettaglioRigaCommessa)
                                ' Double-to-Decimal conversion of the advance. The movement
                                ' receives this value as its absolute quantity.
                                Dim QtaMovMag As Decimal = QtaAvanzDecr
                                If objFunzioniMagazzino.ModificaMovimentoMagazzino(DBdata, DBdataTran, objMovimento.Chiave, QtaMovMag, objMovimento.Prezzo, objMovimento.Data, objMovimento.CodiceElemento, objMovimento.ChiaveLotto, False, objMovimento.Magazzino) = False Then Throw New Exception("er_ModificaMovimentoMagazzino")
                            End If
                        End If
                        ' Decremented even when nothing was added, so a request with nothing open
                        ' passes the full remaining amount on to the next link.
                        QtaResa -= QtaAvanzDecr
                    ElseIf objRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
                        ' Same open-amount rule for sales requests. These get progress only, with
                        ' no commission or movement update.
                        Dim QtaAvanzDecr As Double = objRichiesta.Quantita - objRichiesta.QuantitaRicevuta
                        If QtaAvanzDecr > objRichLegRigOrd.Competenza Then QtaAvanzDecr = objRichLegRigOrd.Competenza
                        If QtaResa < QtaAvanzDecr Then QtaAvanzDecr = QtaResa
                        If QtaAvanzDecr > 0 Then
                            'in Compenso
                            If objFunzioniRichieste.AggiornaAvanzamentoBollattezioneSuRichiesta(DBdata, DBdataTran, objRichiesta.Chiave, QtaAvanzDecr, objRichiesta.DataArrivoEffettivo, objRigaDDT.TipoOrdine, False, -1D, False, False, False) = False Then Throw New Exception("er_AggiornaAvanzamentoBollattezioneSuRichiesta")
                        End If
                        QtaResa -= QtaAvanzDecr
                    End If

                Next
            End If

            '4 AGGIORNAMENTO RIGA ORDINE E AVANZAMENTI E ELIMINO EVENTUALE DDT INTERNO DI RIENTRO
            If objRigaDDT.ChiaveRigaOrdine > 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                ' Progress on the purchase order row is recalculated after the request updates
                ' above.
                Dim ObjFunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
                'Aggiorno avanzamento bollatezza presente su riga ordine di acquisto
                If ObjFunzioniOrdiniAcquisto.aggAvanzBolleRigaOrdAcq(DBdata, DBdataTran, objRigaDDT.ChiaveRigaOrdine, True) = False Then Throw New Exception("aggAvanzBolleRigaOrdAcq_" & objRigaDDT.ChiaveRigaOrdine)
            ElseIf objRigaDDT.ChiaveRigaOrdine > 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                ' For subcontracting, the order row progress is recalculated, and then the
                ' production phase if one is linked.
                Dim ObjFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)

                'Aggiorno avanzamento bollatezza presente su riga ordine conto lavoro
                If ObjFunzioniOrdiniContoLavoro.aggAvanzBolleRigaOrdTer(DBdata, DBdataTran, objRigaDDT.ChiaveRigaOrdine, True) = False Then Throw New Exception("aggAvanzBolleRigaOrdTer_" & objRigaDDT.ChiaveRigaOrdine)

                'aggiornamento avanzamento sulla fase produzione (per le cariche a macchina)
                Dim objRigaOrdineContoLavoro As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = ObjFunzioniOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, objRigaDDT.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If objRigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro")
                ' The production phase is updated only when the subcontracting row carries both a
                ' production order key and a phase key greater than zero.
                If objRigaOrdineContoLavoro.ChiaveOrdineProduzione > 0 AndAlso objRigaOrdineContoLavoro.ChiaveFaseProduzione > 0 Then
                    Dim objFunzioniOrdiniProduzione As New FunzioniOrdiniProduzione(Login)
                    If objFunzioniOrdiniProduzione.AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, objRigaOrdineContoLavoro.ChiaveFaseProduzione) = False Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
                End If
            End If

            'Aggiornamento testata
            If AggiornaTestataDDT Then
                ' Skipped when AggiornaTestataDDT is False; otherwise a failure here aborts the
                ' whole change.
                If Me.AggiornaTestataDDTFornitore(DBdata, DBdataTran, objRigaDDT.ChiaveDDT) = False Then Throw New Exception("er_AggiornaTestataDDTFornitore")
            End If

            '5 AGGIORNAMENTO EVENTUALE RESIDUO RESO
            If objRigaDDT.ChiaveRigaReso > 0 Then
                ' Applies only when the row was created from a commission return row.
                Dim objFunzioniResiComm As New FunzioniResiComm(Login)
                Dim objResiduoRigaReso As FunzioniResiComm.ResiduoRigaReso = objFunzioniResiComm.RecuperaResiduoRigaReso(DBdata, DBdataTran, objRigaDDT.ChiaveRigaReso, objRigaDDT.Chiave)
                ' A ChiaveDDTFor of 0 is read as "no residue record yet for this return row and
                ' delivery-note row". One is then inserted with the size of the change, for
                ' example old 10 and new 7 give 3.
                If objResiduoRigaReso.ChiaveDDTFor = 0 Then
                    'inserimenti
                    If objFunzioniResiComm.InserisciResiduoRigaReso(DBdata, DBdataTran, 0, objRigaDDT.ChiaveRigaReso, objRigaDDT.Chiave, objRigaDDT.Prodotto, Math.Abs(Quantita - objRigaDDT.Quantita), objRigaDDT.ChiaveTestataLotto) = False Then Throw New Exception("er_InserisciResiduoRigaReso_" & objRigaDDT.Chiave)
                Else
                    ' An existing residue is shifted by the signed change. For example, 3 with old
                    ' 7 and new 9 becomes 5.
                    If objFunzioniResiComm.ModificaResiduoRigaReso(DBdata, DBdataTran, 0, objRigaDDT.ChiaveRigaReso, objRigaDDT.Chiave, objRigaDDT.Prodotto, objResiduoRigaReso.Quantita + (Quantita - objRigaDDT.Quantita), objRigaDDT.ChiaveTestataLotto) = False Then Throw New Exception("er_ModificaResiduoRigaReso_" & objRigaDDT.Chiave)
                End If
            End If

            '6 CONTROLLO RIENTRI RECLAMI
            Dim arRientri As ArrayList = objFunzioniReclami.RecuperaListaDDTRientriReclamiDaChiaveRigaDDTFor(DBdata, DBdataTran, objRigaDDT.Chiave, 0)
            ' Only the first complaint return found for this row is adjusted to the new quantity.
            If Not arRientri Is Nothing AndAlso arRientri.Count > 0 Then
                ' Items of an ArrayList are Object, so .chiave in the message is resolved at run
                ' time. The call receives both the master-data connection and the transactional
                ' one.
                If Not objFunzioniReclami.ModificaDDTRientroReclamo(DBCurr, DBdata, DBdataTran, arRientri.Item(0), Quantita) Then Throw New Exception("er_ModificaDDTRientroReclamo_" & arRientri.Item(0).chiave)
            End If

            ' Closed on the success path; the Finally check then finds it already closed.
            DBCurr.Close()

            Return True

        Catch ex As Exception
            ' The error is logged with the current user and False is returned. DBdataTran is
            ' neither committed nor rolled back here, so writes made before the failure stay
            ' pending in the caller's transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers exits through the Catch block, where DBCurr may still be open.
            If DBCurr.State <> ConnectionState.Closed Then
                DBCurr.Close()
            End If
        End Try

    End Function

#End Region

End Class
